' Provides commands that copy or derive attribute values between area themes of the drawing's GIS
' objects, and a routine that assigns address attributes to a picked area. Each command first
' turns off the kernel connection's AutoCAD event handling and collects its input at the editor.
' It then finds matching objects through the kernel's interior-point and element-by-point queries,
' writes new values into the objects' attribute collections, and saves all changed objects in one
' AttChangedMultiple call. getThemeFromInput turns a typed theme ID into a configured theme for
' both copy commands. A separate helper marks annotations visible or hidden for the active drawing
' scales, which getActiveScales collects.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Partial Public Class OOCDocCommands

#Region "Book_Functions"
    ''' <summary>
    ''' Sets TempStr to "V" on every annotation of the theme's kernel counterpart, then clears it to
    ''' an empty string when getShowByScale returns False for the given scale list. Annotations
    ''' whose geometry info is missing or not a GIS annotation keep "V", and a message is logged for
    ''' each of them. The transaction is only read through and is disposed in Finally without a
    ''' commit.
    ''' </summary>
    Private Shared Sub setKernelAnnotationVisibleStatus(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc, ByRef Theme As TORTERIO.OOC.OOCConfig.OOCConfigData.OOCTheme, ByVal ActiveScales As List(Of Double))
        Dim KernelTheme As OOCKernel.cOOCTheme = Nothing
        Dim Trans As Transaction = Nothing
        Try
            KernelTheme = OOCKernel.TORTERIOArray.Theme_GetByID(KernelConnDoc.OOCKernel.Themes, Theme.ID)
            ' A theme that is not found in the kernel, or that has no annotations, leaves
            ' everything untouched and starts no transaction.
            If Not KernelTheme Is Nothing AndAlso Not KernelTheme.AnnotationObjects Is Nothing AndAlso KernelTheme.AnnotationObjects.Count > 0 Then
                Trans = AcadDoc.TransactionManager.StartTransaction
                For Each GeomAnno As OOCKernel.OOCGeom.OOCGeomAnnotation In KernelTheme.AnnotationObjects
                    GeomAnno.TempStr = "V" 'Alle auf initialer Anzeige setzen. Leere Strings nach Check löschen
                    ' ExternalID is held as a number, and Hex converts it to the handle string
                    ' used for the lookup. For example, 255 becomes "FF".
                    Dim gi As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(KernelConnDoc, getObjectIDByHandle(AcadDoc.Database, Hex(GeomAnno.ExternalID)), Trans)
                    If Not gi Is Nothing AndAlso gi.IsGisAnno Then
                        If Not gi.getShowByScale(ActiveScales) Then
                            GeomAnno.TempStr = ""
                        End If
                    Else 'Nicht löschen weil die Kommentarlisten in den KernelObjekten verbleiben
                        Call TORTERIOMessaging.MessageAdd2("Fehler bei Annotations-Sichtbarkeitserkennung, getGeomInfo liefert falschen oder keinen Wert")
                    End If
                Next
            End If
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Fehler bei Annotations-Sichtbarkeitserkennung", ex)
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Collects the DrawScale of each display representation whose Active value is 1, skipping
    ''' duplicates and keeping the order of first appearance. For example, the pairs (1, 500), (0,
    ''' 1000), (1, 500) and (1, 250) give {500, 250}. If no representation is active, the list is
    ''' empty.
    ''' </summary>
    Private Shared Function getActiveScales(ByRef KernelConnDoc As TORTERIO.OOC.OOCAcad.OOCKernelConnDoc) As List(Of Double)
        Dim Result As New List(Of Double)
        For Each DispRep As OOCAcad.LstItemDispRep In KernelConnDoc.OOCDrawingInfo.OOCDispRepColl
            If DispRep.Active = 1 AndAlso Not Result.Contains(DispRep.DrawScale) Then
                Result.Add(DispRep.DrawScale)
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' For each target-theme area that carries the target attribute, finds the single source-theme
    ''' area under an interior point and copies the source attribute's value into it. The prompts
    ''' come in a fixed order: source theme, source attribute name, target theme, target attribute
    ''' name. A cancelled or empty name prompt ends the command without a message.
    ''' </summary>
    Public Shared Sub CopyAttBetweenThemes()
        Dim AcadDoc As Document = Nothing, Lock As DocumentLock = Nothing, Trans As Transaction = Nothing
        Dim oldAcEventsActive As Boolean

        Try
            ' The previous flag value is saved before it is cleared, so Finally can restore it
            ' even when an exception occurs.
            oldAcEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            AcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

            Dim _KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim SourceTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            Dim SourceAttName As String = "", TargetAttName As String = "", DestTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            Dim GoOn As Boolean = True

            If GoOn Then
                SourceTheme = getThemeFromInput(AcadDoc, _KernelConnDoc, "ThemeID des Basisthemas (z.B.: ThemeID des KG-Flaechenthemas): ")
                If SourceTheme Is Nothing Then
                    Call TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    GoOn = False
                ElseIf SourceTheme.DefThemeTypeVID <> 3 Then
                    Call TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    GoOn = False
                End If
            End If
            If GoOn Then
                Dim Prompt As PromptResult = AcadDoc.Editor.GetString("Attributsbezeichnung des Basisthemes (KGNummer): ")

                ' Cancelled or whitespace-only input leaves the name empty, and the GoOn check
                ' below stops the command.
                If Prompt.Status = PromptStatus.OK AndAlso Prompt.StringResult.Trim.Length > 0 Then
                    SourceAttName = Prompt.StringResult.Trim
                End If
                If SourceAttName.Length = 0 Then
                    GoOn = False
                End If
            End If

            If GoOn Then
                DestTheme = getThemeFromInput(AcadDoc, _KernelConnDoc, "OOCThemeID des Zielthemas (z.B.: ThemeID von Flwi): ")
                If DestTheme Is Nothing Then
                    Call TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    GoOn = False
                ElseIf DestTheme.DefThemeTypeVID <> 3 Then
                    Call TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    GoOn = False
                End If
            End If
            If GoOn Then
                Dim Prompt As PromptResult = AcadDoc.Editor.GetString("Attributsbezeichnung des Zielthemas (KGNummer): ")

                If Prompt.Status = PromptStatus.OK AndAlso Prompt.StringResult.Trim.Length > 0 Then
                    TargetAttName = Prompt.StringResult.Trim
                End If
                If TargetAttName.Length = 0 Then
                    GoOn = False
                End If
            End If

            If GoOn Then
                Dim SourceColl As New Collection, DestColl As New Collection
                ' Only objects whose extended entity data application name matches the wildcard
                ' "ISHXOOC_GIS*" are offered for selection.
                Dim MySelection As ObjectIdCollection =
                    getSelectionObjIDs_ByEEDAppName(AcadDoc.Editor, "ISHXOOC_GIS*")
                If Not MySelection Is Nothing AndAlso MySelection.Count > 0 Then
                    For Each nextOid As ObjectId In MySelection
                        ' Invalid or erased IDs are skipped. An exception for a single object is
                        ' caught, and that object is simply left out of both collections.
                        If nextOid.IsValid AndAlso Not nextOid.IsErased Then
                            Try
                                Dim gi As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(_KernelConnDoc, nextOid, Trans)
                                If Not gi Is Nothing AndAlso gi.IsGisGeom Then
                                    ' The source theme is checked first. If the same ID was
                                    ' entered for both themes, every object goes into SourceColl,
                                    ' DestColl stays empty, and the "no target objects" message is
                                    ' shown.
                                    If gi.OOCThemeID = SourceTheme.ID Then
                                        SourceColl.Add(gi)
                                    ElseIf gi.OOCThemeID = DestTheme.ID Then
                                        DestColl.Add(gi)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    If SourceColl.Count > 0 AndAlso DestColl.Count > 0 Then
                        Dim DestData As New Collection
                        For Each DestGeomInfo As OOCAcad.OOCGeomInfo In DestColl 'Alle Ziel-Klassifizierungen durchlaufen
                            ' Attributes are keyed by "TORTERIOKey_" plus the name. Targets
                            ' without this attribute are not touched.
                            If DestGeomInfo.OOCAttributes.Contains("TORTERIOKey_" & TargetAttName) Then 'Haben diese das Zielattribut?...


                                Dim PolyPoints As OOCKernel.TORTERIOArray = DestGeomInfo.KernelPointColl

                                ' A polygon needs at least three vertices. Targets with fewer
                                ' vertices produce only debug output and are left unchanged.
                                If PolyPoints.Count > 2 Then
                                    ' The interior point of the target polygon is the probe for
                                    ' the source theme. The source area is therefore found by
                                    ' position, not by any stored link.
                                    Dim pIn As OOCKernel.OOCGeom.OOCGeomBaseXYZR = _KernelConnDoc.OOCKernel.GetPointInPolygon(DestGeomInfo.KernelPointColl)
                                    Dim Arr As OOCKernel.TORTERIOArray = _KernelConnDoc.OOCKernel.GetElementsByPoint(SourceTheme.ID, pIn)
                                    ' If no source area or several source areas lie under the
                                    ' point, this target is skipped without a message.
                                    If Not Arr Is Nothing AndAlso Arr.Count = 1 Then 'Genau 1 Objekt unterhalb MittelPunkt gefunden...
                                        Dim found As OOCKernel.OOCGeom.OOCGeomPoly = CType(Arr.Item(0), OOCKernel.OOCGeom.OOCGeomPoly)
                                        If found.Attributes.Contains("TORTERIOKey_" & SourceAttName) Then ' hat dieses weiters ein Quell-Attribut?
                                            ' Only the Value of the existing target attribute
                                            ' object is replaced. The target then joins DestData
                                            ' for the batched save.
                                            CType(DestGeomInfo.OOCAttributes("TORTERIOKey_" & TargetAttName), OOCKernel.TORTERIOAttribute).Value = CType(found.Attributes("TORTERIOKey_" & SourceAttName), OOCKernel.TORTERIOAttribute).Value
                                            DestData.Add(DestGeomInfo)
                                        End If
                                    End If
                                Else
                                    Debug.Print("zu wenige vertizes fuer Polylinie")
                                End If
                            End If
                        Next
                        If DestData.Count > 0 Then
                            ' All changed targets are saved in one call after the loop, so nothing
                            ' is written while the matching is still in progress.
                            Call OOCAcad.OOCGeomInfo.AttChangedMultiple(DestData, True, False)
                        End If
                    Else
                        ' Only one message is shown. When both collections are empty, only the
                        ' source-theme message appears.
                        If SourceColl.Count = 0 Then
                            Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte in Basisthema gefunden", True, False, True)
                        ElseIf DestColl.Count = 0 Then
                            Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte in Zielthema gefunden", True, False, True)
                        End If
                    End If
                Else
                    Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Keine OOC-Objekte gefunden", True, False, True)
                End If
            End If

        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Fehler beim Kopieren der Attribute zwischen Themen", ex)
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
            If Not Lock Is Nothing Then
                Lock.Dispose()
                Lock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = oldAcEventsActive
        End Try
    End Sub
    ''' <summary>
    ''' Sets the fixed attribute "NutzungsUeberschreibung" on each target-theme area to "Ja" when
    ''' exactly one source area lies under its interior point and that area's OOCObjectID differs
    ''' from the source theme's DefaultObjectVID. Otherwise the value is an empty string. For
    ''' example, with DefaultObjectVID 7, a found ID of 12 gives "Ja", while a found ID of 7 or no
    ''' match gives "".
    ''' </summary>
    Public Shared Sub CopyAttBetweenThemes2()
        Dim AcadDoc As Document = Nothing, Lock As DocumentLock = Nothing, Trans As Transaction = Nothing
        Dim oldAcEventsActive As Boolean
        ' CmpVal1 is the default value written to a target, and CmpVal2 is the value written when
        ' the covering source object differs from the theme's default object.
        Dim DestAttName As String = "NutzungsUeberschreibung", CmpVal1 As String = "", CmpVal2 As String = "Ja"
        Try
            oldAcEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            AcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current


            Dim _KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive
            Dim SourceTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing, SourceValue As Integer = -1
            Dim DestTheme As OOCConfig.OOCConfigData.OOCTheme = Nothing
            Dim GoOn As Boolean = True

            If GoOn Then
                SourceTheme = getThemeFromInput(AcadDoc, _KernelConnDoc, "ThemeID des Basisthemas angeben (z.B.: Nutzung)")
                If SourceTheme Is Nothing Then
                    Call TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    GoOn = False
                ElseIf SourceTheme.DefThemeTypeVID <> 3 Then
                    Call TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    GoOn = False
                ElseIf SourceTheme.DefaultObjectVID <= 0 Then
                    Call TORTERIOMessaging.MessageAdd2("Thema hat keine 'Insel/Entwidmet'-Definition")
                    GoOn = False
                Else
                    SourceValue = SourceTheme.DefaultObjectVID ' Insel
                End If
            End If
            If GoOn Then
                DestTheme = getThemeFromInput(AcadDoc, _KernelConnDoc, "ThemeID des Zielthemas angeben (z.B.: Flwi-Widmung)")
                If DestTheme Is Nothing Then
                    Call TORTERIOMessaging.MessageAdd2("Kein Thema mit dieser ID vorhanden")
                    GoOn = False
                ElseIf DestTheme.DefThemeTypeVID <> 3 Then
                    Call TORTERIOMessaging.MessageAdd2("Thema ist kein Flächenthema")
                    GoOn = False
                End If
            End If
            If GoOn Then
                Dim MySelection As ObjectIdCollection =
                    getSelectionObjIDs_ByEEDAppName(AcadDoc.Editor, "ISHXOOC_GIS*")
                If Not MySelection Is Nothing AndAlso MySelection.Count > 0 Then
                    Dim PolyInfos As New Collection
                    For Each nextOid As ObjectId In MySelection
                        If nextOid.IsValid AndAlso Not nextOid.IsErased Then
                            Try
                                Dim gi As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(_KernelConnDoc, nextOid, Trans)
                                ' Only target-theme objects from the selection are processed. The
                                ' source areas come from the kernel's point query, so they do not
                                ' need to be selected.
                                If Not gi Is Nothing AndAlso gi.IsGisGeom AndAlso gi.OOCThemeID = DestTheme.ID Then
                                    Dim OOCPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = _KernelConnDoc.OOCKernel.GetPointInPolygon(gi.KernelPointColl)
                                    If Not OOCPoint Is Nothing Then
                                        Dim Value As String = CmpVal1
                                        Dim Arr As OOCKernel.TORTERIOArray = _KernelConnDoc.OOCKernel.GetElementsByPoint(SourceTheme.ID, OOCPoint)
                                        If Not Arr Is Nothing AndAlso Arr.Count = 1 Then
                                            Dim found As OOCKernel.OOCGeom.OOCGeomPoly = CType(Arr.Item(0), OOCKernel.OOCGeom.OOCGeomPoly)
                                            ' CInt is applied to the stored object ID. A
                                            ' non-numeric value throws, the per-object Catch
                                            ' absorbs it, and that target is left unchanged.
                                            If CInt(CType(found.Attributes("TORTERIOKey_OOCObjectID"), OOCKernel.TORTERIOAttribute).Value) <> SourceValue Then
                                                Value = CmpVal2
                                            End If
                                        ElseIf Not Arr Is Nothing AndAlso Arr.Count > 1 Then
                                            Call TORTERIOMessaging.MessageAdd2("Mehrere Objekte in SourceTheme bei Punkt " & Format(OOCPoint.X, "0.00") & "/" & Format(OOCPoint.Y, "0.00"))
                                        End If
                                        ' The value is written, and the object collected, only
                                        ' when it differs from the current value, so unchanged
                                        ' objects are not saved again.
                                        If CType(gi.OOCAttributes("TORTERIOKey_" & DestAttName), OOCKernel.TORTERIOAttribute).Value.ToString <> Value Then
                                            CType(gi.OOCAttributes("TORTERIOKey_" & DestAttName), OOCKernel.TORTERIOAttribute).Value = Value
                                            PolyInfos.Add(gi)
                                        End If
                                    Else
                                        Debug.Print("VertexFehler, Polygon-Innenpunkt nicht auffindbar")
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    If PolyInfos.Count > 0 Then
                        ' One batched save covers every target whose value changed. If nothing
                        ' changed, no save is made.
                        Call OOCAcad.OOCGeomInfo.AttChangedMultiple(PolyInfos, True, False)
                    End If
                End If
            End If
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Unbekannter Fehler bei AttributsFuellung", ex)
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
            If Not Lock Is Nothing Then
                Lock.Dispose()
                Lock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = oldAcEventsActive
        End Try
    End Sub
    ''' <summary>
    ''' Prompts for a theme ID and returns the configured theme only if the prompt succeeded, Val of
    ''' the text is greater than 0, and the raw text exists as a key in the theme collection.
    ''' Otherwise it returns Nothing, and exceptions are swallowed. For example, "0" is rejected
    ''' even if such a key exists. "12abc" passes the Val test but is found only if that exact key
    ''' exists.
    ''' </summary>
    Private Shared Function getThemeFromInput(ByRef AcadDoc As Document, ByRef KernelConnDoc As OOCAcad.OOCKernelConnDoc, ByVal MsgTxt As String) As OOCConfig.OOCConfigData.OOCTheme
        Dim Result As OOCConfig.OOCConfigData.OOCTheme = Nothing
        Try
            Dim Prompt As PromptResult = AcadDoc.Editor.GetString(MsgTxt)

            If Prompt.Status = PromptStatus.OK AndAlso Val(Prompt.StringResult) > 0 AndAlso _
            KernelConnDoc.pOOCConfigData.OOCThemeColl.Contains(Prompt.StringResult) Then
                Dim PrompTheme As OOCConfig.OOCConfigData.OOCTheme = _
                CType(KernelConnDoc.pOOCConfigData.OOCThemeColl.Item(Prompt.StringResult), OOCConfig.OOCConfigData.OOCTheme)
                If Not PrompTheme Is Nothing Then
                    Result = PrompTheme
                End If
            End If
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Repeatedly asks for a point and, for each point inside exactly one area of the theme with
    ''' key 9910200, writes the street name and house number from FdoData into that area's address
    ''' attributes. Pressing Enter or cancelling ends the loop, and all collected areas are then
    ''' saved in one call. The function returns False only when an exception reaches the outer
    ''' Catch. The save comes after the loop inside the Try, so in that case nothing is saved.
    ''' </summary>
    Public Shared Function setAdresseAttributes(ByRef FdoData As System.Collections.Generic.Dictionary(Of String, Object)) As Boolean
        Dim Result As Boolean = True
        Dim ActiveDoc As Document = Nothing, Lock As DocumentLock = Nothing, Trans As Transaction = Nothing
        Dim oldAcEventsActive As Boolean
        Try
            oldAcEventsActive = OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
            ActiveDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            Dim _KernelConnDoc As OOCAcad.OOCKernelConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

            Dim PolyInfos As New Collection

            ' If the configuration lacks this theme key, no point is requested, nothing changes,
            ' and the function returns True.
            If _KernelConnDoc.pOOCConfigData.OOCThemeColl.Contains(9910200.ToString) Then
                Dim AdrTheme As OOCConfig.OOCConfigData.OOCTheme = CType(_KernelConnDoc.pOOCConfigData.OOCThemeColl.Item(9910200.ToString), OOCConfig.OOCConfigData.OOCTheme)

                Dim GoOn As Boolean = True
                While GoOn
                    Dim ppo As New PromptPointOptions(vbCrLf & "Punkt für OoC-Zielobjekt zeigen (innerhalb OoC-Fläche für Adresszuweisung): ")
                    ' AllowNone lets a plain Enter return a non-OK status, which ends the loop.
                    ppo.AllowNone = True
                    ppo.AllowArbitraryInput = False
                    Dim ppr As PromptPointResult = ActiveDoc.Editor.GetPoint(ppo)
                    If ppr IsNot Nothing AndAlso ppr.Status = PromptStatus.OK Then
                        Dim CursorPoint As OOCKernel.OOCGeom.OOCGeomBaseXYZR = New OOCKernel.OOCGeom.OOCGeomBaseXYZR(ppr.Value.X, ppr.Value.Y, ppr.Value.Z)
                        Dim Arr As OOCKernel.TORTERIOArray = _KernelConnDoc.OOCKernel.GetElementsByPoint(AdrTheme.ID, CursorPoint)
                        ' A point outside every address area, or inside several overlapping ones,
                        ' is ignored and the prompt is shown again.
                        If Not Arr Is Nothing AndAlso Arr.Count = 1 Then
                            Dim GeomPoly As OOCKernel.OOCGeom.OOCGeomPoly = TryCast(Arr.Item(0), OOCKernel.OOCGeom.OOCGeomPoly)

                            Dim PolyObjID As ObjectId = getObjectIDByHandle(AcadDoc.Database, GeomPoly.ExternalID)
                            Dim gi As OOCAcad.OOCGeomInfo = OOCAcad.OOCGeomInfo.getOOCGeomInfo(_KernelConnDoc, PolyObjID, Trans)
                            ' Without geometry info the point is skipped, and the loop asks for
                            ' the next point.
                            If gi Is Nothing Then Continue While
                            Dim StrName As String, Nr1Str As String, Nr2Str As String, NrResult As String

                            ' Dictionary.Item throws KeyNotFoundException when a key is missing.
                            ' The outer Catch then logs the error, ends the loop and returns
                            ' False.
                            StrName = FdoData.Item("STRASSENAME").ToString.Trim
                            ' The number and its suffix are joined, with only the suffix trimmed.
                            ' For example, "12" and " a" give "12a".
                            Nr1Str = FdoData.Item("NR_1").ToString & FdoData.Item("NR_1Z").ToString.Trim
                            Nr2Str = FdoData.Item("NR_2").ToString & FdoData.Item("NR_2Z").ToString.Trim
                            NrResult = Nr1Str
                            ' A second number produces a range. For example, NR_1 "12", NR_1Z "a",
                            ' NR_2 "14" and NR_2Z "" give "12a-14". If both second fields are
                            ' empty, the result is just "12a".
                            If Not String.IsNullOrWhiteSpace(Nr2Str) Then
                                NrResult = NrResult & "-" & Nr2Str
                            End If
                            CType(gi.OOCAttributes.Item("TORTERIOKey_AdrStrasse"), OOCKernel.TORTERIOAttribute).Value = StrName
                            CType(gi.OOCAttributes.Item("TORTERIOKey_AdrHausnummer"), OOCKernel.TORTERIOAttribute).Value = NrResult
                            ' Picking the same area again adds it a second time to the batch, each
                            ' time with the same FdoData values.
                            PolyInfos.Add(gi)
                        End If
                    Else
                        GoOn = False
                    End If
                End While
            End If

            'Save Attributes
            If PolyInfos.Count > 0 Then
                ' The flags passed here match those used by the two copy commands.
                Call TORTERIO.OOC.OOCAcad.OOCGeomInfo.AttChangedMultiple(PolyInfos, True, False)
            End If


        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Fehler bei Adressdatenzuweisung", ex)
            ' The False result tells the caller that the assignment stopped on an error and that
            ' the collected changes were not saved.
            Result = False
        Finally
            If Not Trans Is Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
            If Not Lock Is Nothing Then
                Lock.Dispose()
                Lock = Nothing
            End If
            OOCAcad.OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = oldAcEventsActive
        End Try
        Return Result
    End Function
#End Region

End Class

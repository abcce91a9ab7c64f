' Shows the drawing information of a connected kernel document in a property grid and in two data
' grids, one for display representations and one for themes, and writes edits back to the drawing.
' Assigning OOCKernelConnDoc drives everything: it fills the fixed drop-down lists, binds the
' property grid, and then binds the representation grid before the theme grid, because the theme
' list is filtered by the active flags of the bound representations. Save buttons write a grid's
' collection to the drawing. Cancel buttons reload the drawing's lists and rebind. The
' pEnableEvents flag is cleared while the grids rebind, so the click handlers ignore that phase.
' Splitter positions are kept as percentages in each splitter's Tag and reapplied on resize.
#If DEBUG = False Then
Option Strict On			'ursprünglich Off
#Else
Option Strict On
#End If
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports Autodesk.AutoCAD
Imports TORTERIO.OOC.OOCAcad.OOC_UiMain
Imports System.Runtime.InteropServices

Public Class UC_OOCDrawing

    ''' <summary>
    ''' One entry of the scale drop-down: ID is the value stored in the grid cell and DispScale is
    ''' the text shown for it.
    ''' </summary>
    Private Class LstMassstabItem
        Private pID As Integer
        Private pDispScale As String
        Public Sub New(ID As Integer, DispScale As String)
            pID = ID
            pDispScale = DispScale
        End Sub
        Public ReadOnly Property ID As Integer
            Get
                ID = pID
            End Get
        End Property
        Public ReadOnly Property DispScale As String
            Get
                DispScale = pDispScale
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One entry of the active drop-down; ID 1 is the active value, which is the value
    ''' UpdateDGVs_Theme tests for when deciding which themes to list.
    ''' </summary>
    Private Class LstActiveItem
        Private pID As Integer
        Private pName As String
        Public Sub New(ID As Integer, Name As String)
            pID = ID
            pName = Name
        End Sub
        Public ReadOnly Property ID As Integer
            Get
                ID = pID
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Name = pName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One entry of the theme status drop-down, mapping a numeric status to its shown name.
    ''' </summary>
    Private Class LstThemeStatus
        Private pID As Integer
        Private pName As String
        Public Sub New(ID As Integer, Name As String)
            pID = ID
            pName = Name
        End Sub
        Public ReadOnly Property ID As Integer
            Get
                ID = pID
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Name = pName
            End Get
        End Property
    End Class

    Private pKernelConnDoc As OOCAcad.OOCKernelConnDoc
    ''' <summary>
    ''' Cached from pKernelConnDoc.OOCDrawingInfo when the connection is assigned; Nothing means
    ''' there is no drawing to show, and the refresh and cancel paths test for it.
    ''' </summary>
    Private pDrawingInfo As OOCAcad.OOCDrawingInfo
    Private pOracleUC As UCOracle
    ''' <summary>
    ''' False until Load and while UpdateDGVs_FromDwg rebinds; the cell-click, create and delete
    ''' handlers do nothing while it is False.
    ''' </summary>
    Private pEnableEvents As Boolean

    Private Sub UC_OOCDrawing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The field defaults to False, so the grid handlers only start reacting once the control
        ' has loaded.
        pEnableEvents = True
    End Sub

    Private Sub InitializeValues_DGV_DrawingDispRep_MassstabListe()
        On Error Resume Next
        ' The Items.Count check makes the list be built once; later connections keep it. If no
        ' scales are configured, nothing is bound and the next assignment tries again.
        If DGV_DrawingDispRep_ScaleOverwrite.Items.Count = 0 Then
            Dim tLstItems As New List(Of UC_OOCDrawing.LstMassstabItem)
            If Not OOCConfigData.OOCDispScaleColl Is Nothing Then
                For Each OOCConfigDispScale As OOCConfig.OOCConfigData.OOCDispScale In OOCConfigData.OOCDispScaleColl
                    ' If a config entry's ID fails CInt, the whole statement is skipped under
                    ' Resume Next, so that entry is dropped rather than aborting the list.
                    tLstItems.Add(New LstMassstabItem(CInt(OOCConfigDispScale("ID")), CStr(OOCConfigDispScale("DispScale").ToString)))
                Next
                DGV_DrawingDispRep_ScaleOverwrite.DataSource = tLstItems
                DGV_DrawingDispRep_ScaleOverwrite.ValueMember = "ID"
                DGV_DrawingDispRep_ScaleOverwrite.DisplayMember = "DispScale"
            End If
        End If
        On Error GoTo 0
    End Sub

    Private Sub InitializeValues_DGV_DrawingDispRep_ActiveListe()
        On Error Resume Next
        If DGV_DrawingDispRep_Active.Items.Count = 0 Then
            Dim tLstItems As New List(Of UC_OOCDrawing.LstActiveItem)
            ' These IDs are the values of a representation's Active field; 1 is what
            ' UpdateDGVs_Theme treats as active.
            tLstItems.Add(New LstActiveItem(1, "aktiv"))
            tLstItems.Add(New LstActiveItem(0, "nicht aktiv"))
            DGV_DrawingDispRep_Active.DataSource = tLstItems
            If DGV_DrawingDispRep_Active.ValueMember <> "ID" Then DGV_DrawingDispRep_Active.ValueMember = "ID"
            If DGV_DrawingDispRep_Active.DisplayMember <> "Name" Then DGV_DrawingDispRep_Active.DisplayMember = "Name"
        End If
        On Error GoTo 0
    End Sub

    Private Sub InitializeValues_DGV_DrawingThemes_StatusListe()
        On Error Resume Next
        If DGV_DrawingTheme_Status.Items.Count = 0 Then
            Dim tLstItems As New List(Of UC_OOCDrawing.LstThemeStatus)
            tLstItems.Add(New LstThemeStatus(0, "ein"))
            tLstItems.Add(New LstThemeStatus(1, "gesperrt"))
            tLstItems.Add(New LstThemeStatus(2, "aus"))
            DGV_DrawingTheme_Status.DataSource = tLstItems
            If DGV_DrawingTheme_Status.ValueMember <> "ID" Then DGV_DrawingTheme_Status.ValueMember = "ID"
            If DGV_DrawingTheme_Status.DisplayMember <> "Name" Then DGV_DrawingTheme_Status.DisplayMember = "Name"
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Last size seen by UC_Resize, so a Resize event without a real size change does not force a
    ''' repaint.
    ''' </summary>
    Private tPrevSize As New Size(0, 0)
    Private Sub UC_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.Size <> tPrevSize Then
            Me.Update()
            tPrevSize = Me.Size
        End If
    End Sub

    <CLSCompliant(False)>
    Public Property UCOracle As UCOracle
        Get
            UCOracle = pOracleUC
        End Get
        Set(value As UCOracle)
            pOracleUC = value
        End Set
    End Property

    Public Property OOCKernelConnDoc As OOCAcad.OOCKernelConnDoc
        Get
            OOCKernelConnDoc = pKernelConnDoc
        End Get
        Set(value As OOCAcad.OOCKernelConnDoc)
            pKernelConnDoc = value
            ' A connection without drawing info is treated like Nothing: all three views are
            ' cleared.
            If Not value Is Nothing Then
                pDrawingInfo = value.OOCDrawingInfo
            Else
                pDrawingInfo = Nothing
            End If
            If pDrawingInfo Is Nothing Then
                PG_DrawingProperties.SelectedObject = Nothing
                DGV_DrawingDispRep.DataSource = Nothing
                DGV_DrawingThemes.DataSource = Nothing
            Else
                ' Lookup lists are filled before the grids are bound, so drop-down cells find
                ' their display entries when the data arrives.
                InitializeValues_DGV_DrawingDispRep_MassstabListe()
                InitializeValues_DGV_DrawingDispRep_ActiveListe()
                InitializeValues_DGV_DrawingThemes_StatusListe()
                DGV_DrawingDispRep.AutoGenerateColumns = False
                DGV_DrawingThemes.AutoGenerateColumns = False
                UpdatePG_FromDwg()
                UpdateDGVs_FromDwg()
            End If
        End Set
    End Property

    Private Sub UpdatePG_FromDwg()
        On Error Resume Next
        PG_DrawingProperties.SelectedObject = pDrawingInfo
        On Error GoTo 0
    End Sub

    Private Sub UpdateDGVs_FromDwg()
        On Error Resume Next
        ' Blocks the cell-click, create and delete handlers during rebinding.
        pEnableEvents = False

        If Not pDrawingInfo Is Nothing Then
            Dim tempColl As Collection
            tempColl = pKernelConnDoc.OOCDrawingInfo.getLstItemsDispRep_FromDwg
            ' Representations must be bound first, because UpdateDGVs_Theme looks up each theme's
            ' representation in DGV_DrawingDispRep.DataSource.
            UpdateDGVs_DispRep(tempColl)
            tempColl = pKernelConnDoc.OOCDrawingInfo.getLstItemsTheme_FromDwg
            UpdateDGVs_Theme(tempColl)
        End If

        ' Reached even if a step failed, because Resume Next carries on, so the handlers are never
        ' left blocked.
        pEnableEvents = True
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Builds the grid source from a fresh read of the drawing's representation list, ordered by
    ''' name and keyed by ID, so that UpdateDGVs_Theme can look items up by DispRepVID.
    ''' </summary>
    Private Sub UpdateDGVs_DispRep(ByRef DispRepColl As Collection)
        On Error Resume Next
        Dim tempColl As Collection = pKernelConnDoc.OOCDrawingInfo.getLstItemsDispRep_FromDwg

        Dim lstDispReps As New SortedList(Of String, OOCAcad.LstItemDispRep)
        Dim lstTemp As Collection
        For Each tempItem As OOCAcad.LstItemDispRep In tempColl
            ' SortedList.Add throws on a repeated name; Resume Next skips it, so only the first
            ' item with a given name is kept.
            lstDispReps.Add(tempItem.Name, tempItem)
        Next
        lstTemp = New Collection
        For Each tempItem As OOCAcad.LstItemDispRep In lstDispReps.Values
            ' Collection keeps insertion order, so rows appear sorted by name. Example: items
            ' named B with ID 7 and A with ID 3 give rows A then B, keyed 3 and 7. A repeated ID
            ' also fails Add and is skipped.
            lstTemp.Add(tempItem, tempItem.ID)
        Next
        DGV_DrawingDispRep.DataSource = lstTemp
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Refreshes the themes of the Oracle control, then lists only themes whose representation is
    ''' in the representation grid and active, one row per theme ID.
    ''' </summary>
    Private Sub UpdateDGVs_Theme(ByRef ThemeColl As Collection)
        On Error Resume Next
        If Not pOracleUC Is Nothing Then
            'ORACLE-Thema-DataGridView aktualisieren
            pOracleUC.Themes = pKernelConnDoc.OOCKernel.Themes
        End If


        ' If the representation grid has no source, the theme grid keeps its previous source.
        If Not ThemeColl Is Nothing AndAlso Not DGV_DrawingDispRep.DataSource Is Nothing Then
            Dim tLstOOCObjects As Collection
            Dim tLstItemDispReps As Collection
            Dim tItemDispRep As OOCAcad.LstItemDispRep


            tLstOOCObjects = New Collection
            tLstItemDispReps = CType(DGV_DrawingDispRep.DataSource, Collection)
            For Each tTheme As OOCAcad.LstItemTheme In ThemeColl
                ' Collection.Item raises an error for an unknown key; Resume Next then skips this
                ' assignment entirely.
                tItemDispRep = CType(tLstItemDispReps.Item(tTheme.DispRepVID), OOCAcad.LstItemDispRep)
                If Not tItemDispRep Is Nothing Then
                    ' The Contains check keeps the first theme for each ID and skips later ones.
                    If tItemDispRep.Active = 1 AndAlso Not tLstOOCObjects.Contains(tTheme.ID) Then
                        tLstOOCObjects.Add(tTheme, tTheme.ID)
                    End If
                End If
                ' Reset on each pass, so that a failed lookup on the next pass leaves Nothing
                ' rather than the previous theme's representation. Example: theme A points at an
                ' active representation and is shown; theme B points at an unknown ID, its lookup
                ' fails, tItemDispRep stays Nothing and B is left out.
                tItemDispRep = Nothing
            Next
            DGV_DrawingThemes.DataSource = tLstOOCObjects
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Writes the representation grid to the drawing, then rebuilds the theme grid because a
    ''' changed Active flag changes which themes are listed.
    ''' </summary>
    Private Sub SaveDGVs_DispRep()
        On Error Resume Next
        Dim tItemDispRep As OOCAcad.LstItemDispRep
        Dim tempColl As Collection

        tempColl = CType(DGV_DrawingDispRep.DataSource, Collection)

        pKernelConnDoc.OOCDrawingInfo.setLstItemsDispRep_ToDwg(tempColl)

        tempColl = pKernelConnDoc.OOCDrawingInfo.getLstItemsTheme_FromDwg
        UpdateDGVs_Theme(tempColl)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Merges the grid's themes with the drawing's. Grid items go in first, so edited values win
    ''' per ID. Themes hidden from the grid, such as those of inactive representations, are still
    ''' written back. Example: grid IDs 1 and 2, drawing IDs 1, 2 and 5: 1 and 2 come from the grid
    ''' and 5 from the drawing.
    ''' </summary>
    Private Sub SaveDGVs_Theme()
        On Error Resume Next
        Dim tLstItemThemes As Collection
        Dim tLstItemThemesNew As New Collection
        tLstItemThemes = CType(DGV_DrawingThemes.DataSource, Collection)
        If Not tLstItemThemes Is Nothing Then
            For Each tNewItem As OOCAcad.LstItemTheme In tLstItemThemes
                If Not tLstItemThemesNew.Contains(tNewItem.ID) Then tLstItemThemesNew.Add(tNewItem, tNewItem.ID)
            Next
        End If
        tLstItemThemes = Nothing
        tLstItemThemes = pKernelConnDoc.OOCDrawingInfo.getLstItemsTheme_FromDwg
        If Not tLstItemThemes Is Nothing Then
            For Each tNewItem As OOCAcad.LstItemTheme In tLstItemThemes
                If Not tLstItemThemesNew.Contains(tNewItem.ID) Then tLstItemThemesNew.Add(tNewItem, tNewItem.ID)
            Next
        End If

        tLstItemThemes = Nothing
        pKernelConnDoc.OOCDrawingInfo.setLstItemsThemes_ToDwg(tLstItemThemesNew)
        On Error GoTo 0
    End Sub

    Private Sub CMD_DrawingDispRep_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Save.Click
        SaveDGVs_DispRep()
    End Sub

    Private Sub CMD_DrawingDispRep_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Cancel.Click
        ' Discards grid edits by reloading the lists from the drawing, then rebinds both grids.
        If Not pDrawingInfo Is Nothing Then pDrawingInfo.Lists_Reload()
        UpdateDGVs_FromDwg()
    End Sub

    Private Sub CMD_DrawingThemes_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingThemes_Save.Click
        SaveDGVs_Theme()
    End Sub

    Private Sub CMD_DrawingThemes_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingThemes_Cancel.Click
        If Not pDrawingInfo Is Nothing Then pDrawingInfo.Lists_Reload()
        UpdateDGVs_FromDwg()
    End Sub


    Private Sub DGV_DrawingThemes_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_DrawingThemes.CellClick
        'CMD_DrawingThemes_CADtoGIS zeitweilig gar nicht mehr zugänglich
        On Error Resume Next
        ' The transfer button is turned off on every click and turned back on only for a theme
        ' whose configuration has a default object.
        If CMD_DrawingThemes_CADtoGIS.Enabled = True Then CMD_DrawingThemes_CADtoGIS.Enabled = False
        If Not pKernelConnDoc Is Nothing Then
            If pEnableEvents Then
                ' A header click gives RowIndex -1; the failing row access is skipped, the
                ' variable stays Nothing, and the button stays disabled.
                Dim selLstItemTheme As OOCAcad.LstItemTheme = CType(DGV_DrawingThemes.Rows(e.RowIndex).DataBoundItem, OOCAcad.LstItemTheme)
                If Not selLstItemTheme Is Nothing Then
                    Dim tOOCTheme As OOCConfig.OOCConfigData.OOCTheme
                    ' An ID missing from OOCThemeColl raises an error that is skipped, leaving
                    ' tOOCTheme Nothing.
                    tOOCTheme = CType(OOCConfigData.OOCThemeColl.Item(selLstItemTheme.ID), OOCConfig.OOCConfigData.OOCTheme)
                    If Not tOOCTheme Is Nothing Then
                        If Not tOOCTheme.DefaultObject Is Nothing Then
                            CMD_DrawingThemes_CADtoGIS.Enabled = True
                        End If
                    End If
                End If
            End If
        End If
        On Error GoTo 0
    End Sub

    Private Sub TS_DrawingThemes_CADtoGIS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingThemes_CADtoGIS.Click
        On Error Resume Next

        Dim ID As String

        ' Only the row of the first selected cell is used.
        If Not DGV_DrawingThemes.SelectedCells Is Nothing AndAlso DGV_DrawingThemes.SelectedCells.Count > 0 Then
            ID = CType(DGV_DrawingThemes.Rows(DGV_DrawingThemes.SelectedCells.Item(0).RowIndex).DataBoundItem, OOCAcad.LstItemTheme).ID
            ' The On Error statement cleared Err, so a non-zero number here means the selected
            ' row's item could not be read as a theme.
            If Err.Number = 0 AndAlso ID.Length > 0 Then
                ' Focus goes to the active AutoCAD drawing window before the transfer, which runs
                ' on the application's active kernel document, not on pKernelConnDoc.
                OOCDeclarations.SetFocus(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Window.Handle)
                '=============================================
                '=============================================
                'Übernehmen des Themas in Oracle
                KernelConnApp.KernelConnDocActive.OOCGeomToKernel(ID, True, False)
                '=============================================
                '=============================================
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktives Thema selektiert (2)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein aktives Thema selektiert", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        End If
        On Error GoTo 0
    End Sub

    '=================================
    '=================================
    'KernelDrawing-Objekte erzeugen / löschen

    Private Sub DGV_DrawingDispRep_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_DrawingDispRep.CellClick
        On Error Resume Next
        If Not pKernelConnDoc Is Nothing Then
            If pEnableEvents Then
                If e.RowIndex >= 0 Then
                    Dim SelLstItemDispRep As OOCAcad.LstItemDispRep
                    SelLstItemDispRep = CType(DGV_DrawingDispRep.Rows(e.RowIndex).DataBoundItem, OOCAcad.LstItemDispRep)
                    If Not SelLstItemDispRep Is Nothing Then
                        If OOCAcad.OOC_UiMain.OOCConfigData.OOCDispRepColl.Contains(SelLstItemDispRep.ID) Then
                            Dim tOOCDispRep As OOCConfig.OOCConfigData.OOCDispRep
                            tOOCDispRep = CType(OOCAcad.OOC_UiMain.OOCConfigData.OOCDispRepColl(SelLstItemDispRep.ID), OOCConfig.OOCConfigData.OOCDispRep)
                            If Not tOOCDispRep Is Nothing Then
                            End If
                        End If
                    End If
                Else
                    'Keine Selektion in DataGridView mehr vorhanden
                End If
            End If
        End If
        On Error GoTo 0
    End Sub
    Private Sub CMD_DrawingDispRep_Create_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Create.Click
        ' An empty array has upper bound -1; this value is tested after collecting to see whether
        ' any row was found.
        Dim tIDs(-1) As Integer
        If Not pKernelConnDoc Is Nothing Then
            If pEnableEvents Then
                If Not DGV_DrawingDispRep.SelectedCells Is Nothing AndAlso DGV_DrawingDispRep.SelectedCells.Count > 0 Then
                    ' Looping rows outside and selected cells inside yields IDs in ascending row
                    ' order, each row once even if several of its cells are selected. Example:
                    ' cells selected in rows 3, 1 and again 3 give the IDs of rows 1 and 3, in
                    ' that order.
                    For tRowIndex As Integer = 0 To DGV_DrawingDispRep.RowCount - 1
                        For Each tCell As DataGridViewCell In DGV_DrawingDispRep.SelectedCells
                            If tCell.RowIndex = tRowIndex Then
                                Dim tItem As OOCAcad.LstItemDispRep = CType(DGV_DrawingDispRep.Rows(tCell.RowIndex).DataBoundItem, OOCAcad.LstItemDispRep)
                                If Not tItem Is Nothing Then
                                    ' The array grows by one slot per collected row, and the ID
                                    ' goes into the new last slot.
                                    ReDim Preserve tIDs(tIDs.GetUpperBound(0) + 1)
                                    tIDs(tIDs.GetUpperBound(0)) = CInt(tItem.ID)
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If
                ' The kernel is called only if at least one row was collected.
                If tIDs.GetUpperBound(0) >= 0 Then
                    pKernelConnDoc.OOCDispRepObjectsCreate(tIDs, -1, -1)
                End If
                ' Focus returns to AutoCAD whether or not anything was created.
                TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End If
        End If
    End Sub

    Private Sub CMD_DrawingDispRep_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Delete.Click
        ' Collects selected IDs in the same way as the create button and passes them to the
        ' kernel's remove call instead.
        Dim tIDs(-1) As Integer
        If Not pKernelConnDoc Is Nothing Then
            If pEnableEvents Then
                If Not DGV_DrawingDispRep.SelectedCells Is Nothing AndAlso DGV_DrawingDispRep.SelectedCells.Count > 0 Then
                    For tRowIndex As Integer = 0 To DGV_DrawingDispRep.RowCount - 1
                        For Each tCell As DataGridViewCell In DGV_DrawingDispRep.SelectedCells
                            If tCell.RowIndex = tRowIndex Then
                                Dim tItem As OOCAcad.LstItemDispRep = CType(DGV_DrawingDispRep.Rows(tCell.RowIndex).DataBoundItem, OOCAcad.LstItemDispRep)
                                If Not tItem Is Nothing Then
                                    ReDim Preserve tIDs(tIDs.GetUpperBound(0) + 1)
                                    tIDs(tIDs.GetUpperBound(0)) = CInt(tItem.ID)
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If
                If tIDs.GetUpperBound(0) >= 0 Then
                    pKernelConnDoc.OOCDispRepObjectsRemove(tIDs, -1, -1)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSetFocus()
            End If
        End If
    End Sub


    '=================================
    '=================================

    Public Sub SplitPosRecalc(ByRef ControlsColl As Control.ControlCollection, ByVal RecalcAlsoInactive As Boolean)
        'Rekursive Neuberechnung der Splitterpositionen
        On Error Resume Next
        ' With RecalcAlsoInactive False, recalculation runs only while a child of this control has
        ' focus; the resize handler passes False.
        If RecalcAlsoInactive OrElse Not Me.ActiveControl Is Nothing Then
            For Each tempSplit As Control In ControlsColl
                If TypeOf tempSplit Is System.Windows.Forms.Splitter Then
                    If tempSplit.Parent.Visible Then
                        Dim tSplitPosition As Integer

                        With CType(tempSplit, Splitter)
                            ' Orientation is read from shape. A splitter narrower than tall is
                            ' vertical and is placed at a percentage of its parent's width;
                            ' otherwise the parent's height is used. Example: parent width 800 and
                            ' a stored 30 give 240. A missing tag counts as 50.
                            If .Width < .Height Then
                                'vertikaler Splitter
                                tSplitPosition = CInt(tempSplit.Parent.Width * (Val(TORTERIO_Forms_TagHandling.Tag_ValGet(tempSplit, "SplitPercent", "50")) / 100))
                            Else
                                'horizontaler Splitter
                                tSplitPosition = CInt(tempSplit.Parent.Height * (Val(TORTERIO_Forms_TagHandling.Tag_ValGet(tempSplit, "SplitPercent", "50")) / 100))
                            End If
                            CType(tempSplit, Splitter).SplitPosition = tSplitPosition
                        End With
                    Else
                        ' A splitter whose parent is hidden is not positioned, but its children
                        ' are still visited.
                        If Not tempSplit.Controls Is Nothing Then
                            If tempSplit.Controls.Count > 0 Then
                                SplitPosRecalc(tempSplit.Controls, RecalcAlsoInactive)
                            End If
                        End If
                    End If
                End If
                ' Every control with children is descended into, so nested splitters at any depth
                ' are reached.
                If tempSplit.Controls.Count > 0 Then
                    SplitPosRecalc(tempSplit.Controls, RecalcAlsoInactive)
                End If
            Next
        End If
        On Error GoTo 0
    End Sub
    Private Sub UserControl_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim tempcontrols As Control.ControlCollection = Me.Controls
        ' Reapplies the stored percentages so splitters keep their proportions as the control
        ' resizes.
        SplitPosRecalc(tempcontrols, False)
    End Sub
    Private Sub SPLIT_SplitterMovedHor(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SPLIT_DrawingThemes.SplitterMoved
        'Berechnung der Splitposition innerhalb eines Splitters als Prozentangabe
        On Error Resume Next
        Dim tSplitter As Splitter = CType(sender, Splitter)
        ' Stores the position as a percentage of the parent's width, the inverse of the vertical
        ' case in SplitPosRecalc. Example: 240 of 800 is saved as 30. Hidden layouts are skipped
        ' so their sizes do not overwrite the value.
        If Not tSplitter Is Nothing AndAlso Not tSplitter.Parent Is Nothing AndAlso tSplitter.Visible AndAlso tSplitter.Parent.Visible Then
            'SplitposyPercent in Parent speichern
            TORTERIO_Forms_TagHandling.Tag_ValSave(CType(tSplitter, Control), "SplitPercent", CInt(tSplitter.SplitPosition * 100 / tSplitter.Parent.Width).ToString)
        End If
        On Error GoTo 0
    End Sub
    Private Sub SPLIT_SplitterMovedVer(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SPLIT_Main.SplitterMoved
        'Berechnung der Splitposition innerhalb eines Splitters als Prozentangabe
        On Error Resume Next
        Dim tSplitter As Splitter = CType(sender, Splitter)

        ' Same as above but relative to the parent's height; the Height > 0 test keeps the
        ' division from running on a collapsed parent.
        If Not tSplitter Is Nothing AndAlso Not tSplitter.Parent Is Nothing AndAlso tSplitter.Visible AndAlso tSplitter.Parent.Visible AndAlso tSplitter.Parent.Height > 0 Then
            'SplitposyPercent in Parent speichern
            TORTERIO_Forms_TagHandling.Tag_ValSave(CType(tSplitter, Control), "SplitPercent", CInt(tSplitter.SplitPosition * 100 / tSplitter.Parent.Height).ToString)
        End If
        On Error GoTo 0
    End Sub

    Private Sub DGV_DrawingDispRep_DataBindingComplete(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles DGV_DrawingDispRep.DataBindingComplete
        ' Layout is suspended while rows are shown or hidden, and resumed after both the normal
        ' and the failure path.
        DGV_DrawingDispRep.SuspendLayout()
        Try
            Dim tExchangeisActive As Boolean = False

            If DGV_DrawingDispRep.Rows.Count > 0 Then
                Dim tLineName As String = "+"
                ' The row at the currency manager's position can't be hidden either (the grid
                ' refuses it even with no current cell), so the position goes to a shown row first.
                Dim tShownRow As DataGridViewRow = DGV_DrawingDispRep.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r As DataGridViewRow) Not CType(r.DataBoundItem, OOCAcad.LstItemDispRep).IsForExchange)
                If tShownRow IsNot Nothing Then BindingContext(DGV_DrawingDispRep.DataSource).Position = tShownRow.Index
                ' Rows of exchange items are hidden and the others are shown; finding any exchange
                ' row turns exchange on below.
                For Each rTempRow As DataGridViewRow In DGV_DrawingDispRep.Rows
                    If CType(rTempRow.DataBoundItem, OOCAcad.LstItemDispRep).IsForExchange Then
                        ' The grid cannot hide the row holding the current cell, so the current
                        ' cell is cleared first.
                        If DGV_DrawingDispRep.CurrentCell IsNot Nothing Then DGV_DrawingDispRep.CurrentCell = Nothing
                        rTempRow.Visible = False
                        tExchangeisActive = True
                    Else
                        rTempRow.Visible = True
                    End If
                Next
            End If

            ' Stays False when the grid is empty or no row is for exchange.
            OOCMainUI.ShpExchangeEnabled = tExchangeisActive
        Catch ex As Exception
            Debug.WriteLine("")
            ' Any failure, such as a row without a bound representation item, turns exchange off.
            OOCMainUI.ShpExchangeEnabled = False
        End Try
        DGV_DrawingDispRep.ResumeLayout()
    End Sub

    Private Sub PG_DrawingProperties_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PG_DrawingProperties.PropertyValueChanged
        ' Forwards property edits to the drawing info object, but only when the grid is showing an
        ' OOCDrawingInfo.
        If Not s Is Nothing AndAlso Not CType(s, PropertyGrid).SelectedObject Is Nothing Then
            Dim tOOCObject As OOCAcad.OOCDrawingInfo
            tOOCObject = TryCast(CType(s, PropertyGrid).SelectedObject, OOCAcad.OOCDrawingInfo)
            If Not tOOCObject Is Nothing Then
                tOOCObject.DrawingInfo_PropertyValueChanged(s, e)
            End If
        End If
    End Sub
End Class

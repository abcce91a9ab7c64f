' Builds, filters and marks the object tree of the main user control, lets tree objects be dragged
' into AutoCAD or targeted by the context menu, keeps splitter positions as stored percentages,
' and turns toolbar buttons into document commands. TREE_OOCObjectStructure_Update either re-adds
' a cached node array or rebuilds the tree from the configuration, prunes it bottom-up with
' CheckNodesForDisplay1, then collapses lone wrapper roots with CheckNodesForDisplay2, handing the
' result back to the caller as the next cache. tDragNodeObject is shared by the mouse handlers:
' MouseDown sets it, MouseMove consumes it for one drag, and MouseUp clears it. Splitter moves
' write a percentage into the splitter's Tag, which SplitPosRecalc later reads back to position
' every nested splitter after resizes or panel toggles.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.OOC.OOCAcad
Imports TORTERIO.OOC.OOCAcad.OOCKernelConnDoc
Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
Imports System.Drawing.Color

Partial Public Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

#Region "Properties"

    ''' <summary>
    ''' Maps the German caption in the action combo box to an action type by exact text match, so
    ''' renaming a combo entry without changing its Case here breaks the mapping.
    ''' </summary>
    Public ReadOnly Property ActionType() As OOCActionType
        Get
            Dim ActType As OOCActionType
            With COMB_DrawEdit_ActionType
                Select Case .Text
                    Case "Zuweisen CAD" : ActType = OOCActionType.AssignCAD
                    Case "Zuweisen CAD mehrfach - Layer" : ActType = OOCActionType.AssignCADmultipleByLayer
                    Case "Zuweisen CAD mehrfach - Zeigen" : ActType = OOCActionType.AssignCADmultipleBySelect
                    Case "Zuweisen OOC" : ActType = OOCActionType.AssignOOC
                    Case "Zuweisen OOC aus ConfigInfo" : ActType = OOCActionType.AssignOOCFromConfig
                    Case "Zuweisen FDO mehrfach - Zeigen" : ActType = OOCActionType.AssignFDOmultipleBySelect
                    Case "Teilen" : ActType = OOCActionType.Split
                    Case "Teilen mehrfach - Layer" : ActType = OOCActionType.SplitMultipleByLayer
                    Case "Teilen mehrfach - Zeigen" : ActType = OOCActionType.SplitMultipleBySelect
                    Case "Vereinigen" : ActType = OOCActionType.Join
                    ' An unknown caption only logs a message; ActType was never assigned, so the
                    ' enum's zero value is returned and the caller carries on with it.
                    Case Else : TORTERIOMessaging.MessageAdd2("Zuweisungstyp undefiniert", Nothing, 255, False, Nothing)
                End Select
            End With
            Return ActType
        End Get
    End Property

    ''' <summary>
    ''' True when the full-tree setting is off; only then does the tree update prune nodes by theme
    ''' and display representation state.
    ''' </summary>
    Public ReadOnly Property CleanObjectTree() As Boolean
        Get
            Return Not My.Settings.ShowFullTree
        End Get
    End Property

    ''' <summary>
    ''' The setter pushes the value to the tree's node tooltips, the popup menu and the dropdown of
    ''' each top-level menu item; deeper submenu levels are not touched.
    ''' </summary>
    Public Property ShowToolTip() As Boolean
        Get
            Return pShowToolTips
        End Get
        Set(ByVal Value As Boolean)
            Dim oMenuItem As ToolStripMenuItem
            Dim oToolStripDropDown As ToolStripDropDown
            pShowToolTips = Value
            TREE_OOCObjectStructure.ShowNodeToolTips = Value
            MenPop_OOCObjectTree.ShowItemToolTips = Value
            For Each oMenuItem In MenPop_OOCObjectTree.Items
                oToolStripDropDown = oMenuItem.DropDown
                oToolStripDropDown.ShowItemToolTips = Value
            Next
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' MainTreeNodesCopy is both input and output: a non-empty array reused when ReinitTree is
    ''' False, or replaced by the freshly built top-level nodes. With On Error Resume Next, any
    ''' failing step is skipped and execution continues, so ResumeLayout is still reached.
    ''' </summary>
    Public Sub TREE_OOCObjectStructure_Update(ByRef LstItemsTheme As Collection, ByRef LstItemsDispRep As Collection, ByRef MainTreeNodesCopy() As TreeNode, ByVal ReinitTree As Boolean)
        On Error Resume Next
        Me.SuspendLayout()
        ' Emptying the tree first lets the cached nodes, which came out of this same tree, be
        ' added back without duplicates.
        TREE_OOCObjectStructure.Nodes.Clear()
        If MainTreeNodesCopy IsNot Nothing AndAlso MainTreeNodesCopy.GetLength(0) > 0 AndAlso Not ReinitTree Then
            ' Baumstruktur bereits vorhanden und nur Anzeige updaten
            TREE_OOCObjectStructure.Nodes.AddRange(MainTreeNodesCopy)
        Else
            Dim ObjTrees As TreeNode()
            ' The rebuild path fills the tree straight from the configuration data; the theme and
            ' display representation lists are consulted only when CleanObjectTree is True.
            OOC_UiMain.OOCConfigData.OOCObjectsToTree(TREE_OOCObjectStructure.Nodes, False, False, False, False, False)
            ' Aufräumen bzgl. Theme-/DispRep-Filterung
            If CleanObjectTree Then
                ' Only representations with Active = 1 are keyed by their ID here; adding a second
                ' item with the same ID raises an error, which Resume Next skips, so the first one
                ' wins.
                Dim LstItemsDispRepActive As New Collection()
                For Each LstItmDispRep As LstItemDispRep In LstItemsDispRep
                    If LstItmDispRep.Active = 1 Then
                        LstItemsDispRepActive.Add(LstItmDispRep, LstItmDispRep.ID)
                    End If
                Next
                ' Filtering has to run before the flattening step, because removing leaves can
                ' turn a root into a single-child wrapper that CheckNodesForDisplay2 then lifts
                ' away.
                CheckNodesForDisplay1(TREE_OOCObjectStructure.Nodes, LstItemsTheme, LstItemsDispRepActive)
                CheckNodesForDisplay2(TREE_OOCObjectStructure.Nodes)
            End If
            ' Baumstruktur für Tab generieren
            ReDim ObjTrees(TREE_OOCObjectStructure.Nodes.Count - 1)
            TREE_OOCObjectStructure.Nodes.CopyTo(ObjTrees, 0)
            ' Assigning through the ByRef parameter is what gives the caller the cache for the
            ' next call.
            MainTreeNodesCopy = ObjTrees
        End If
        Me.ResumeLayout()
        On Error GoTo 0
    End Sub

    'Muss mehrstufig sein -> bottom up, da sonst Kindknoten nicht richtig erkannt werden
    Private Sub CheckNodesForDisplay1(ByRef Nodes As TreeNodeCollection, ByRef LstItemsTheme As Collection, ByRef LstItemsDispRepActive As Collection)
        ' The loop runs from the last index down because Remove shrinks the collection and would
        ' shift the items not yet visited. Children are checked before their parent, so a parent
        ' whose children were all removed is judged as a leaf in the same pass.
        On Error Resume Next
        If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
            For i As Integer = Nodes.Count - 1 To 0 Step -1
                With Nodes(i)
                    CheckNodesForDisplay1(.Nodes, LstItemsTheme, LstItemsDispRepActive)
                    If .Nodes Is Nothing OrElse .Nodes.Count = 0 Then
                        Dim oOCObject As OOCObject
                        ' A leaf whose Tag is not an OOCObject, such as an emptied grouping node,
                        ' is dropped.
                        oOCObject = TryCast(.Tag, OOCObject)
                        If oOCObject Is Nothing Then
                            .Remove()
                        ElseIf oOCObject.OOCTheme Is Nothing Then
                            .Remove()
                        ElseIf oOCObject.ID = oOCObject.OOCTheme.DefaultObjectVID AndAlso Not My.Settings.ShowIslandObjectsInTree Then
                            .Remove()
                        Else
                            Dim tThemeID As String = oOCObject.OOCTheme.ID.ToString
                            Dim LstItmTheme As LstItemTheme = Nothing
                            Dim LstItmDispRep As LstItemDispRep = Nothing
                            ' The lookup key joins theme ID and representation ID, e.g. theme 12
                            ' with representation 3 gives "12|||3". LstItmTheme keeps the last
                            ' entry found, and once any entry is found LstItmDispRep follows each
                            ' later representation in the loop.
                            For Each LstItmDispRep2 As LstItemDispRep In LstItemsDispRepActive
                                If LstItemsTheme.Contains(tThemeID & "|||" & LstItmDispRep2.ID.ToString) Then LstItmTheme = LstItemsTheme.Item(tThemeID & "|||" & LstItmDispRep2.ID.ToString)
                                If LstItmTheme IsNot Nothing Then LstItmDispRep = LstItmDispRep2
                            Next
                            ' The node stays only if a theme entry was found and its status is
                            ' Active.
                            If LstItmTheme Is Nothing OrElse LstItmTheme.Status <> LstItmStatusTypes.Active Then
                                .Remove()
                            ElseIf LstItmDispRep Is Nothing OrElse LstItmDispRep.Active = 0 Then
                                .Remove()
                            ElseIf oOCObject.OOCDrawFuncColl(False).Count = 0 Then
                                .ForeColor = Gray
                            End If
                            LstItmTheme = Nothing
                            LstItmDispRep = Nothing
                        End If
                        oOCObject = Nothing
                    Else
                        'Ebene -> Thema
                    End If
                End With
            Next
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Replaces a single root that has no tag, or whose object has no theme, with its children,
    ''' then repeats. Example: root "Project" holding one "Group" that holds themes A and B; the
    ''' first pass lifts "Group", the second lifts A and B, and the third stops because there are
    ''' two roots.
    ''' </summary>
    Private Sub CheckNodesForDisplay2(ByRef Nodes As TreeNodeCollection)
        On Error Resume Next
        Dim ObjTrees As TreeNode()
        If Nodes.Count = 1 AndAlso (Nodes(0).Tag Is Nothing OrElse CType(Nodes(0).Tag, OOCObject).OOCTheme Is Nothing) Then
            ' Themenelemente nach oben kopieren
            ReDim ObjTrees(Nodes(0).Nodes.Count - 1)
            Nodes(0).Nodes.CopyTo(ObjTrees, 0)
            ' The wrapper is removed before its copied children are added back at this level.
            Nodes(0).Remove()
            Nodes.AddRange(ObjTrees)
            CheckNodesForDisplay2(Nodes)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Prefers the node reference stored on the object and falls back to a search by ID when that
    ''' node is no longer in any TreeView. Nothing, or an object without a stored node, returns at
    ''' once.
    ''' </summary>
    Public Sub TREE_SetNodeByOOCObject(ByRef OOCObject As OOCObject)
        'Knoten für OOCObjekt suchen
        If OOCObject Is Nothing Then Exit Sub
        If OOCObject.Node Is Nothing Then Exit Sub
        Dim oTreeNode As TreeNode
        oTreeNode = OOCObject.Node
        If oTreeNode Is Nothing OrElse (oTreeNode.Text <> OOCObject.Node.Text OrElse oTreeNode.TreeView Is Nothing) Then
            oTreeNode = selectNode(TREE_OOCObjectStructure.Nodes, OOCObject.ID)
        End If
        If oTreeNode Is Nothing Then Exit Sub
        'sichtbar machen
        If Not oTreeNode.IsVisible Then oTreeNode.EnsureVisible()
        Dim If_BackColor As Boolean = False
        Dim Bo_ResetColor As Boolean = True
        ' Selecting the node and then clearing the selection leaves nothing selected, so the
        ' selection highlight does not cover the back color; this runs only when a node was
        ' selected.
        If TREE_OOCObjectStructure.SelectedNode IsNot Nothing Then
            TREE_OOCObjectStructure.SelectedNode() = oTreeNode
            TREE_OOCObjectStructure.SelectedNode() = Nothing
        End If
        'Farbwechsel setzen
        oTreeNode.BackColor = pSearchResBackColor
        ' Records that some nodes carry the search color.
        pTreeNodesAreColored = True
    End Sub

    ''' <summary>
    ''' Depth-first search: each node is tested before its subtree, and the first match in display
    ''' order is returned. Nothing comes back for a null or empty collection or when no tagged
    ''' OOCObject has the ID.
    ''' </summary>
    Private Function selectNode(ByRef Nodes As TreeNodeCollection, ByVal OOCObjectID As Integer) As TreeNode
        Dim oTreeNode As TreeNode
        oTreeNode = Nothing
        If Nodes Is Nothing Then Return Nothing
        If Nodes.Count = 0 Then Return Nothing
        For Each aNode As TreeNode In Nodes
            If aNode.Tag IsNot Nothing AndAlso TypeOf (aNode.Tag) Is OOCObject AndAlso CType(aNode.Tag, OOCObject).ID = OOCObjectID Then
                oTreeNode = aNode
            End If
            If oTreeNode Is Nothing Then oTreeNode = selectNode(aNode.Nodes, OOCObjectID)
            If oTreeNode IsNot Nothing Then Exit For
        Next
        Return oTreeNode
    End Function

    ''' <summary>
    ''' Previous marks are cleared first, so afterwards only the objects in this collection are
    ''' colored; a null or empty collection just clears.
    ''' </summary>
    Public Sub TREE_SetNodeColorsByOOCObject(ByRef OOCObjColl As Collection)
        TREE_ClearMarkedNodes()
        If OOCObjColl Is Nothing OrElse OOCObjColl.Count = 0 Then Exit Sub
        For Each oOOCObj As OOCObject In OOCObjColl
            TREE_SetNodeByOOCObject(oOOCObj)
        Next
    End Sub

    Public Sub TREE_ClearMarkedNodes()
        ' Resets the colors across the whole tree starting from the root nodes.
        TreeNodeSetColorReset(TREE_OOCObjectStructure.Nodes, False)
    End Sub

#End Region

#Region "Events"

    Private Sub UserControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Re-applies the stored split percentages so the panels keep their proportions when the
        ' control is resized.
        Call SplitPosRecalc(Me.Controls, False)
    End Sub

    ''' <summary>
    ''' Stores the split as a whole percent of the parent width, e.g. position 300 in a width of
    ''' 1200 gives "25". A zero width makes CInt overflow, and Resume Next then skips the save.
    ''' </summary>
    Private Sub SPLIT_SplitterMovedHor(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs)
        On Error Resume Next
        Dim aSplitter As Splitter
        aSplitter = CType(sender, Splitter)
        If aSplitter Is Nothing Then Exit Sub
        If aSplitter.Parent Is Nothing Then Exit Sub
        ' Moves made while the splitter or its parent is hidden are not saved, so the stored
        ' percentage is not overwritten then.
        If Not aSplitter.Visible OrElse Not aSplitter.Parent.Visible Then Exit Sub
        TORTERIO_Forms_TagHandling.Tag_ValSave(aSplitter, "SplitPercent", CInt(aSplitter.SplitPosition * 100 / aSplitter.Parent.Width).ToString)
        On Error GoTo 0
    End Sub

    Private Sub SPLIT_SplitterMovedVer(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SPLIT_PropertiesAndHistory.SplitterMoved, SPLIT_TreeAndProperties.SplitterMoved
        On Error Resume Next
        Dim aSplitter As Splitter
        aSplitter = CType(sender, Splitter)
        If aSplitter Is Nothing Then Exit Sub
        If aSplitter.Parent Is Nothing Then Exit Sub
        If Not aSplitter.Visible OrElse Not aSplitter.Parent.Visible Then Exit Sub
        ' Percent of parent height, e.g. 240 of 800 gives "30"; SplitPosRecalc reads this value
        ' back.
        TORTERIO_Forms_TagHandling.Tag_ValSave(aSplitter, "SplitPercent", CInt(aSplitter.SplitPosition * 100 / aSplitter.Parent.Height).ToString)
        On Error GoTo 0
    End Sub

    Private Sub TSMain_PanelOnOff_ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSMain_PanelOnOff_History.Click, TSMain_PanelOnOff_Properties.Click
        ' Both panel toggle buttons share one handler, which re-derives all panel visibility from
        ' their checked states.
        TSMain_PanelOnOff_Regen()
    End Sub

    Private Sub TSMain_DrawEdit_SelectType_Click(sender As Object, e As EventArgs) Handles CHK_DrawEdit_SelectType.CheckedChanged
        With CHK_DrawEdit_SelectType
            If (.Checked) Then
                ' The check box caption shows the current selection mode: OOC when checked, CAD
                ' otherwise.
                .Text = "OOC"
            Else
                .Text = "CAD"
            End If
        End With
    End Sub

    Private Sub TXT_AnnotationCreate_ScalesToShow_TextChanged(sender As Object, e As EventArgs) Handles TXT_AnnotationCreate_ScalesToShow.TextChanged
        ' Every keystroke is written to the settings, so the last text typed becomes the default
        ' scale list.
        My.Settings.OOCScalesToShowDefault = TXT_AnnotationCreate_ScalesToShow.Text
    End Sub

    Private Sub TREE_OOCObjectStructure_MouseDown(sender As Object, e As MouseEventArgs) Handles TREE_OOCObjectStructure.MouseDown
        ' Any click in the tree closes the search panel and removes the search coloring before the
        ' node is handled.
        PANSearch_ShowHide(False)
        TreeNodeSetColorReset(TREE_OOCObjectStructure.Nodes, False)
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            Try
                Dim oTreeNode As TreeNode
                oTreeNode = TREE_OOCObjectStructure.GetNodeAt(e.Location)
                If oTreeNode IsNot Nothing Then
                    TREE_OOCObjectStructure.SelectedNode = oTreeNode
                    Dim oOCObject As OOCObject
                    ' Assigning the Tag to an OOCObject variable throws when the Tag holds another
                    ' type; the Catch then clears the drag candidate.
                    oOCObject = oTreeNode.Tag
                    If oOCObject IsNot Nothing AndAlso oOCObject.OOCTheme IsNot Nothing Then
                        ' Only objects that belong to a theme become drag candidates; others leave
                        ' any earlier value untouched.
                        tDragNodeObject = oOCObject
                    End If
                End If
            Catch ex As Exception
                tDragNodeObject = Nothing
            End Try
        End If
    End Sub

    Private Sub TREE_OOCObjectStructure_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles TREE_OOCObjectStructure.MouseEnter
        If Not TREE_OOCObjectStructure.Focused Then TREE_OOCObjectStructure.Focus() ' Since we are displaying AutoCAD this is required generale
    End Sub

    Private Sub TREE_OOCObjectStructure_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TREE_OOCObjectStructure.MouseMove
        ' A drag starts on the first move while the left button is held after MouseDown stored a
        ' candidate.
        If (e.Button = Windows.Forms.MouseButtons.Left) AndAlso tDragNodeObject IsNot Nothing Then
            Try
                ' The control is disabled for the whole AutoCAD drag operation and enabled again
                ' on both the normal and the error path.
                Me.Enabled = False
                Dim oDataObject As DataObject = New DataObject()
                ' The object is stored under its own type as the data format key.
                oDataObject.SetData(GetType(OOCObject), tDragNodeObject)
                Autodesk.AutoCAD.ApplicationServices.Application.DoDragDrop(TREE_OOCObjectStructure, oDataObject, System.Windows.Forms.DragDropEffects.Copy, New OOCAcad.OOCDropTarget())
                Me.Enabled = True
            Catch ex As Exception
                tDragNodeObject = Nothing
                Me.Enabled = True
            End Try
            ' Cleared after every attempt, so one press starts at most one drag.
            tDragNodeObject = Nothing
        End If
    End Sub

    Private Sub TREE_OOCObjectStructure_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TREE_OOCObjectStructure.MouseUp
        If (e.Button = Windows.Forms.MouseButtons.Right) Then

            Try
                Dim oTreeNode As TreeNode
                oTreeNode = TREE_OOCObjectStructure.GetNodeAt(e.Location)
                If oTreeNode IsNot Nothing Then
                    TREE_OOCObjectStructure.SelectedNode = oTreeNode
                    Dim oOCObject As OOCObject
                    oOCObject = oTreeNode.Tag
                    If oOCObject IsNot Nothing AndAlso oOCObject.OOCTheme IsNot Nothing Then
                        'show OOCThemeID and OOCObjectID for highlight
                        OOCDocCommands.OOCGeom_Highlight_OOCThemeID = oOCObject.OOCTheme.ID
                        OOCDocCommands.OOCGeom_Highlight_OOCObjectID = oOCObject.ID
                        OOCDocCommands.OOCGeom_Grip_OOCThemeID = oOCObject.OOCTheme.ID
                        OOCDocCommands.OOCGeom_Grip_OOCObjectID = oOCObject.ID
                        OOCDocCommands.OOCGeom_Dissolve_ThemeID = oOCObject.OOCTheme.ID
                        OOCDocCommands.OOCDispRepDelete_ThemeID = oOCObject.OOCTheme.ID
                        OOCDocCommands.OOCDispRepDelete_ObjectID = oOCObject.ID
                        OOCDocCommands.OOCDispRepRegen_ThemeID = oOCObject.OOCTheme.ID
                        OOCDocCommands.OOCDispRepRegen_ObjectID = oOCObject.ID
                        OOCDocCommands.OOCGeom_FindIslands_ThemeID = oOCObject.OOCTheme.ID
                        ' The islands entry is enabled only for themes whose DefThemeTypeVID is 3.
                        MenPop_ShowIslands.Enabled = oOCObject.OOCTheme.DefThemeTypeVID = 3
                        ' The menu opens at the click point converted to screen coordinates; it is
                        ' not shown for nodes without a themed object.
                        MenPop_OOCObjectTree.Show(TREE_OOCObjectStructure.PointToScreen(e.Location))
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        ' A button release without a move drops any pending drag candidate.
        If tDragNodeObject IsNot Nothing Then
            tDragNodeObject = Nothing
        End If
    End Sub

    Public Sub SplitPosRecalc(ByRef ControlsColl As Control.ControlCollection, ByVal RecalcAlsoInactive As Boolean)
        On Error Resume Next
        ' Unless RecalcAlsoInactive is set, nothing is done while the control has no active
        ' control.
        If Not RecalcAlsoInactive AndAlso Me.ActiveControl Is Nothing Then Exit Sub

        For Each Ctrl As Control In ControlsColl
            Dim splitpos As Integer
            If TypeOf (Ctrl) Is Splitter Then
                With CType(Ctrl, Splitter)
                    If Ctrl.Parent.Visible Then

                        ' Orientation is inferred from shape: a splitter narrower than tall is
                        ' treated as vertical and scaled by the parent's width. Example: parent
                        ' width 1000 and stored "30" give position 300; with nothing stored the
                        ' default is 50 percent.
                        If .Width < .Height Then
                            ' Für vertikale Splitter
                            splitpos = CInt(Ctrl.Parent.Width * (Val(TORTERIO_Forms_TagHandling.Tag_ValGet(Ctrl, "SplitPercent", "50")) / 100))
                        Else
                            'Für horizontale Splitter
                            splitpos = CInt(Ctrl.Parent.Height * (Val(TORTERIO_Forms_TagHandling.Tag_ValGet(Ctrl, "SplitPercent", "50")) / 100))
                        End If
                        CType(Ctrl, Splitter).SplitPosition = splitpos
                    Else
                        'controls rekursiv durchsuchen und entsprechende splitter suchen
                        If Ctrl.Controls IsNot Nothing AndAlso Ctrl.Controls.Count > 0 Then
                            ' When the splitter's parent is hidden, its position is left alone and
                            ' only its own child controls are searched.
                            SplitPosRecalc(Ctrl.Controls, RecalcAlsoInactive)
                        End If
                    End If
                End With
            End If

            ' Every container is searched recursively, so splitters nested at any depth are
            ' positioned.
            If Ctrl.Controls.Count > 0 Then ' Rekursive Routine: Standard Ansatz
                SplitPosRecalc(Ctrl.Controls, RecalcAlsoInactive)
            End If
        Next

        On Error GoTo 0

    End Sub

    Private Sub TSMain_PanelOnOff_Regen()

        ' Each splitter is shown or hidden together with the panel it separates, so a hidden panel
        ' leaves no stray splitter.
        SPLIT_PropertiesAndHistory.Visible = TSMain_PanelOnOff_History.Checked
        LST_History.Visible = TSMain_PanelOnOff_History.Checked
        SPLIT_TreeAndProperties.Visible = TSMain_PanelOnOff_Properties.Checked
        PAN_SelectedObjects.Visible = TSMain_PanelOnOff_Properties.Checked

        ' Recalculating afterwards applies the stored percentages to the splitters that are now
        ' visible.
        Call SplitPosRecalc(Me.Controls, False)

    End Sub

#End Region

#Region "Commands"

    Private Sub CMD_Drawing_ShowErrMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Drawing_ShowErrMsg.Click
        ' Shows the collected messages starting from ID 0.
        Call TORTERIOMessaging.MessagesShow(0, 0, Nothing, False, False)
    End Sub

    Private Sub CMD_Drawing_CAD2KernelRepair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Drawing_CAD2KernelRepair.Click

        With Me
            .Cursor = Cursors.WaitCursor
            .Enabled = False
            ' The IDs left by the last context menu are set to -1 before DrawingDispRep_Delete
            ' runs, so the deletion does not use the last right-clicked theme or object.
            OOCDocCommands.OOCDispRepDelete_ThemeID = -1
            OOCDocCommands.OOCDispRepDelete_ObjectID = -1
            With OOC_UiMain.KernelConnApp.KernelConnDocActive
                ' The annotation setting is saved and switched off for the run, then restored in
                ' Finally even if an error occurs.
                Dim tAutoSetAnno As Boolean = My.Settings.GeomAdd_AutoSetAnno
                Try
                    My.Settings.GeomAdd_AutoSetAnno = False
                    AcSendMessage(vbCr & "Darstellung löschen", True, False, True)
                    OOCDocCommands.DrawingDispRep_Delete()
                    AcSendMessage("Geometrie zur Korrektur/Optimierung aufbereiten", True, False, True)
                    ' AutoCAD events are off while the geometry is cleared and reloaded twice:
                    ' first a repair pass with pGeomIsInRepair set, then a normal reload with the
                    ' flag cleared.
                    OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = False
                    .pGeomIsInRepair = True
                    .Kernel_ClearAll(True)
                    .OOCGeomToKernel("", True, True)
                    AcSendMessage("Geometrie neu laden", True, False, True)
                    .pGeomIsInRepair = False
                    .Kernel_ClearAll(False)
                    .OOCGeomToKernel("", False, False)
                    AcSendMessage("Korrektur/Optimierung abgeschlossen", True, False, True)
                Catch ex As Exception
                    ' Any failure is only logged; the Finally block still restores the repair
                    ' flag, events, prompt and setting before the control is enabled again.
                    MessageAdd2("Fehler bei Korrektur/Optimierung", ex, MsgTypes.All, False, Nothing)
                Finally
                    .pGeomIsInRepair = False
                    OOC_UiMain.OOCMainUI.OOCKernelConnDoc.AcadEventsActive = True
                    AcSendCommandPrompt()
                    My.Settings.GeomAdd_AutoSetAnno = tAutoSetAnno
                End Try
            End With
            .Enabled = True
            .Cursor = Cursors.Default
        End With
    End Sub

    ''' <summary>
    ''' These toolbar handlers start document commands by name through OOCCommandStartFromInternal
    ''' rather than running the work here.
    ''' </summary>
    Private Sub CMD_DrawEdit_Annotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_Annotate.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCAnnotation_Create")
    End Sub

    Private Sub CMD_DrawEdit_AnnotationsSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_AnnotationsSelect.Click
        With OOC_UiMain.KernelConnApp.KernelConnDocActive
            ' Annotation selection is called directly on the active document connection instead of
            ' going through a named command.
            .OOCAnnotation_Select()
        End With
    End Sub

    Private Sub CMD_DrawEdit_Island_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_Island.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGisIsland")
    End Sub

    Private Sub CMD_DrawEdit_Entwidmen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_Entwidmen.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGisEntwidmen")
    End Sub

    Private Sub CMD_DrawEdit_AreaReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_AreaReport.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCAreaReport_Update")
    End Sub

    Private Sub CMD_DrawEdit_Plot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_OOCPlot.Click
        Dim LastMessageID As Long
        ' The last message ID is noted before plotting, so only messages raised by this plot are
        ' checked and shown.
        LastMessageID = MessagesLastID(255)
        OOCDocCommands.OOCPlot()
        If MessagesErrOccured(LastMessageID) Then Call TORTERIOMessaging.MessagesShow(LastMessageID, 255, Nothing, False, False)
        ' Afterwards the command prompt is restored and focus goes back to AutoCAD.
        AcSendCommandPrompt()
        AcSetFocus()
    End Sub

    Private Sub CMD_DrawEdit_DrawOrderRegen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_DrawOrderRegen.Click
        OOCDocCommands.OOCCommandStartFromInternal("DrawOrderRegen")
    End Sub

    Private Sub CMD_DrawEdit_AttMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawEdit_AttMove.Click
        OOCDocCommands.OOCCommandStartFromInternal("AttMove")
    End Sub

    ''' <summary>
    ''' The temporary layer buttons each map to one named command.
    ''' </summary>
    Private Sub CMD_LayerTemp_Set_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_LayerTemp_Set.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempLayerSet")
    End Sub

    Private Sub CMD_LayerTemp_MoveObjectsTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_LayerTemp_MoveObjectsTo.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempLayerMoveObjectsTo")
    End Sub

    Private Sub CMD_LayerTemp_ObjectsHighlight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_LayerTemp_ObjectsHighlight.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempLayerObjectsHighlight")
    End Sub

    Private Sub CMD_LayerTemp_ObjectsErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_LayerTemp_ObjectsErase.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempLayerObjectsErase")
    End Sub

    ''' <summary>
    ''' The temporary geometry buttons follow the same pattern; this one starts OOCTempGeomGPoly.
    ''' </summary>
    Private Sub CMD_GeomTemp_GPoly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomTemp_GPoly.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempGeomGPoly")
    End Sub

    Private Sub CMD_GeomTemp_TopoClean_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomTemp_TopoClean.Click
        ' The TopoClean button starts the command named OOCTempGeomClosedPoly.
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempGeomClosedPoly")
    End Sub

    Private Sub CMD_GeomTemp_FollowLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomTemp_FollowLine.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempGeomFollowLine")
    End Sub

    Private Sub CMD_GeomTemp_CenterLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomTemp_CenterLine.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempGeomCenterLine")
    End Sub

    Private Sub CMD_GeomTemp_BufferCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomTemp_BufferCreate.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCTempGeomBufferCreate")
    End Sub

#End Region

End Class

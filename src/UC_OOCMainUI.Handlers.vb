' These handlers connect the control's buttons and popup menu items to document commands. Most of
' them write theme and object IDs into shared fields on OOCDocCommands, using -1 to clear a
' restriction, and then start an internal command by name; any ID they do not overwrite keeps
' whatever earlier code stored there. The grip items are the exception: they call OOCGeom_Grip on
' the active kernel document directly. The search section colors tree nodes that match a Like
' pattern and keeps a flag that records whether a reset walk is needed. The exchange buttons pick
' a shape import or export command from a settings value.
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

Partial Public Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

#Region "Geometry Editing"
    Private Sub CMD_GeomEdit_PLineVertexAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomEdit_PLineVertexAdd.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGeomPedit_VertexAdd")
    End Sub
    Private Sub CMD_GeomEdit_PLineBreak_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomEdit_PLineBreak.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGeomPedit_PlineBreak")
    End Sub
    ''' <summary>
    ''' The Reorder button starts the command named OOCGeomPedit_PlineReverse.
    ''' </summary>
    Private Sub CMD_GeomEdit_PLineReorder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_GeomEdit_PLineReorder.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGeomPedit_PlineReverse")
    End Sub
#End Region

#Region "Geometry Display Representations"
    ''' <summary>
    ''' Both IDs are set to -1 before the command starts, so any theme or object left in the fields
    ''' by earlier calls is cleared. This is the same state the erase "all" popup item produces.
    ''' </summary>
    Private Sub CMD_DrawingDispRep_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Delete.Click
        OOCDocCommands.OOCDispRepDelete_ThemeID = -1
        OOCDocCommands.OOCDispRepDelete_ObjectID = -1
        OOCDocCommands.OOCCommandStartFromInternal("DrawingDispRep_Delete")
    End Sub
    ''' <summary>
    ''' This clears the regen fields to -1, just as the regen "all" popup item does.
    ''' </summary>
    Private Sub CMD_DrawingDispRep_Create_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_DrawingDispRep_Create.Click
        OOCDocCommands.OOCDispRepRegen_ThemeID = -1
        OOCDocCommands.OOCDispRepRegen_ObjectID = -1
        OOCDocCommands.OOCCommandStartFromInternal("DrawingDispRep_Create")
    End Sub
#End Region

#Region "Geometry Highlight, Grip, "
    ''' <summary>
    ''' This clears both highlight IDs, the same as the highlight "All" popup item.
    ''' </summary>
    Private Sub CMD_OOCGeom_Highlight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OOCGeom_Highlight.Click
        OOCDocCommands.OOCGeom_Highlight_OOCThemeID = -1
        OOCDocCommands.OOCGeom_Highlight_OOCObjectID = -1
        OOCDocCommands.OOCCommandStartFromInternal("OOCGeom_Highlight")
    End Sub
    Private Sub CMD_OOCGeomInfoAtPoint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OOCGeomInfoAtPoint.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCGeomInfoAtPoint")
    End Sub
    Private Sub CMD_OOCGeomSelectAtPoint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OOCGeomSelectAtPoint.Click
        ' Unlike its neighbours, this handler calls a method directly instead of starting a named
        ' command.
        OOCDocCommands.OOCGeomSelAtPoint()
    End Sub
    ''' <summary>
    ''' The two area-based grip items are enabled only when the current grip scope resolves to a
    ''' theme with DefThemeTypeVID 3. The theme ID takes precedence over the object ID. If both IDs
    ''' are negative, the flag stays False.
    ''' </summary>
    Private Sub MenPop_GeomGrip_DropDownOpened(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_GeomGrip.DropDownOpened
        Dim myOOCTheme As OOCTheme
        Dim myOOCObj As OOCObject
        Dim Filterable As Boolean = False

        Try
            If OOCDocCommands.OOCGeom_Grip_OOCThemeID >= 0 Then
                ' The collection is keyed by the ID as a string, so theme ID 12 is looked up under
                ' the key "12".
                myOOCTheme = pKernelConnDoc.pOOCConfigData.OOCThemeColl.Item(OOCDocCommands.OOCGeom_Grip_OOCThemeID.ToString)
                Filterable = (myOOCTheme.DefThemeTypeVID = 3)
            ElseIf OOCDocCommands.OOCGeom_Grip_OOCObjectID >= 0 Then
                myOOCObj = pKernelConnDoc.pOOCConfigData.OOCObjectColl.Item(OOCDocCommands.OOCGeom_Grip_OOCObjectID.ToString)
                ' An object scope is judged by its owning theme's type.
                Filterable = (myOOCObj.OOCTheme.DefThemeTypeVID = 3)
            End If
        Catch ex As Exception
        Finally
            ' This runs in Finally, so any exception during the lookup is swallowed and leaves
            ' Filterable False, which disables both items.
            MenPop_GeomGrip_byTypeAndArea.Enabled = Filterable
            MenPop_GeomGrip_byThemeAndArea.Enabled = Filterable
        End Try

    End Sub
    ''' <summary>
    ''' One handler serves three menu items and dispatches on the sender's Name. Each case clears
    ''' the IDs outside its scope: All clears both, ByTheme clears only the object ID, and byType
    ''' keeps both stored IDs. The same highlight command then starts in every case.
    ''' </summary>
    Private Sub MenPop_HighLightOOCBasisGeom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_HighLightOOCBasisGeom_byType.Click, MenPop_HighLightOOCBasisGeom_ByTheme.Click, MenPop_HighLightOOCBasisGeom_All.Click

        Dim sMenuItemName As String
        Dim CalledMenuItem As ToolStripMenuItem = sender
        sMenuItemName = CalledMenuItem.Name

        Select Case sMenuItemName
            Case MenPop_HighLightOOCBasisGeom_All.Name
                OOCDocCommands.OOCGeom_Highlight_OOCThemeID = -1
                OOCDocCommands.OOCGeom_Highlight_OOCObjectID = -1
            Case MenPop_HighLightOOCBasisGeom_ByTheme.Name
                OOCDocCommands.OOCGeom_Highlight_OOCObjectID = -1
            Case MenPop_HighLightOOCBasisGeom_byType.Name
                'do nothing
        End Select

        OOCDocCommands.OOCCommandStartFromInternal("OOCGeom_Highlight")
    End Sub
    ''' <summary>
    ''' The stored IDs and two flags are passed to OOCGeom_Grip. The third argument is True only for
    ''' the two Filtered items, and the fourth is True only for the two AndArea items. byType and
    ''' byTypeAndArea leave both stored IDs untouched.
    ''' </summary>
    Private Sub MenPop_GeomGrip_byType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_GeomGrip_byType.Click, MenPop_GeomGrip_byTypeFiltered.Click, MenPop_GeomGrip_byTheme.Click, MenPop_GeomGrip_All.Click, MenPop_GeomGrip_byTypeAndArea.Click, MenPop_GeomGrip_byThemeAndArea.Click, MenPop_GeomGrip_Filtered.Click
        Dim AcadConnDoc As OOCAcad.OOCKernelConnDoc
        ' The target document is resolved at click time from the application's currently active
        ' document.
        AcadConnDoc = OOCAcad.OOC_UiMain.KernelConnApp.KernelConnDocActive

        Dim sMenuItemName As String
        Dim CalledMenuItem As ToolStripMenuItem = sender
        sMenuItemName = CalledMenuItem.Name

        Select Case sMenuItemName
            Case MenPop_GeomGrip_All.Name
                OOCDocCommands.OOCGeom_Grip_OOCThemeID = -1
                OOCDocCommands.OOCGeom_Grip_OOCObjectID = -1
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, False, False)
            Case MenPop_GeomGrip_byTheme.Name
                OOCDocCommands.OOCGeom_Grip_OOCObjectID = -1
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, False, False)
            Case MenPop_GeomGrip_byThemeAndArea.Name
                OOCDocCommands.OOCGeom_Grip_OOCObjectID = -1
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, False, True)
            Case MenPop_GeomGrip_byType.Name
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, False, False)
            Case MenPop_GeomGrip_byTypeAndArea.Name
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, False, True)
            Case MenPop_GeomGrip_byTypeFiltered.Name
                AcadConnDoc.OOCGeom_Grip(OOCDocCommands.OOCGeom_Grip_OOCThemeID, OOCDocCommands.OOCGeom_Grip_OOCObjectID, True, False)
            Case MenPop_GeomGrip_Filtered.Name
                OOCDocCommands.OOCGeom_Grip_OOCThemeID = -1
                OOCDocCommands.OOCGeom_Grip_OOCObjectID = -1
                ' The fields are reset to -1 as well as passing literal -1 values, so later grip
                ' calls also see the widened scope.
                AcadConnDoc.OOCGeom_Grip(-1, -1, True, False)
        End Select
    End Sub
    ''' <summary>
    ''' All clears the stored theme ID before the dissolve command starts, while byTheme keeps it.
    ''' </summary>
    Private Sub MenPop_DissolveOOCBasisGeom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_Dissolve_byTheme.Click, MenPop_Dissolve_All.Click
        Dim sMenuItemName As String
        Dim CalledMenuItem As ToolStripMenuItem = sender
        sMenuItemName = CalledMenuItem.Name

        Select Case sMenuItemName
            Case MenPop_Dissolve_All.Name
                OOCDocCommands.OOCGeom_Dissolve_ThemeID = -1
            Case MenPop_Dissolve_byTheme.Name
                'do nothing
        End Select

        OOCDocCommands.OOCCommandStartFromInternal("OOCGeom_Dissolve")
    End Sub
#End Region

#Region "Geometry Representations"
    ''' <summary>
    ''' This works like the highlight handler, but only senders matched by name start the delete
    ''' command. The byType case keeps both stored IDs, byTheme clears the object ID, and all clears
    ''' both.
    ''' </summary>
    Private Sub MenPop_DispRepErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_DispRepErase_byType.Click, MenPop_DispRepErase_byTheme.Click, MenPop_DispRepErase_all.Click
        Dim bCommandCall As Boolean = True
        Dim sMenuItemName As String
        Dim CalledMenuItem As ToolStripMenuItem = sender
        sMenuItemName = CalledMenuItem.Name

        Select Case sMenuItemName
            Case MenPop_DispRepErase_byType.Name
            Case MenPop_DispRepErase_byTheme.Name
                OOCDocCommands.OOCDispRepDelete_ObjectID = -1
            Case MenPop_DispRepErase_all.Name
                OOCDocCommands.OOCDispRepDelete_ThemeID = -1
                OOCDocCommands.OOCDispRepDelete_ObjectID = -1
            ' An unrecognised sender leaves bCommandCall False, so no command starts.
            Case Else
                bCommandCall = False
        End Select

        If bCommandCall Then OOCDocCommands.OOCCommandStartFromInternal("DrawingDispRep_Delete")
    End Sub
    ''' <summary>
    ''' This mirrors the erase handler, using the regen fields and the DrawingDispRep_Create
    ''' command.
    ''' </summary>
    Private Sub MenPop_DispRepRegen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_DispRepRegen_byType.Click, MenPop_DispRepRegen_byTheme.Click, MenPop_DispRepRegen_all.Click
        Dim bCommandCall As Boolean = True
        Dim sMenuItemName As String
        Dim CalledMenuItem As ToolStripMenuItem = sender
        sMenuItemName = CalledMenuItem.Name

        Select Case sMenuItemName
            Case MenPop_DispRepRegen_byType.Name
            Case MenPop_DispRepRegen_byTheme.Name
                OOCDocCommands.OOCDispRepRegen_ObjectID = -1
            Case MenPop_DispRepRegen_all.Name
                OOCDocCommands.OOCDispRepRegen_ThemeID = -1
                OOCDocCommands.OOCDispRepRegen_ObjectID = -1
            Case Else
                bCommandCall = False
        End Select

        If bCommandCall Then OOCDocCommands.OOCCommandStartFromInternal("DrawingDispRep_Create")
    End Sub
#End Region

#Region "Geometry Analytics"
    Private Sub MenPop_ShowIslands_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenPop_ShowIslands.Click
        OOCDocCommands.OOCCommandStartFromInternal("OOCFindIslands")
    End Sub
#End Region

#Region "Search"
    ''' <summary>
    ''' The colors must be set before any search runs, because the search decides a match by
    ''' comparing BackColor with pSearchResBackColor. The panel is sized 4 pixels narrower than the
    ''' tree.
    ''' </summary>
    Private Sub PANSearch_Initialize()
        PANSearch_ShowHide(False)
        PAN_Search.Width = TREE_OOCObjectStructure.Width - 4
        pSearchResBackColor = Drawing.Color.SkyBlue
        pNodeDefBackColor = Drawing.Color.White
    End Sub
    Private Sub PANSearch_ShowHide(ByVal Show As Boolean)
        If Show Then
            If Not PAN_Search.Visible Then PAN_Search.Visible = True
            ' Focusing the text box lets the user type a search term as soon as the panel appears.
            TXT_SearchStr.Focus()
        Else
            If PAN_Search.Visible Then PAN_Search.Visible = False
        End If
    End Sub
    Private Sub L_Search_MouseClick(sender As Object, e As MouseEventArgs) Handles L_Search.MouseClick
        PANSearch_ShowHide(True)
    End Sub
    ''' <summary>
    ''' The first call clears previous colors and suspends tree layout; recursive calls skip that.
    ''' Children are visited before their parent is tested, so a matching child can become
    ''' pSearchFirstNode ahead of its own parent.
    ''' </summary>
    Private Sub TreeNodeSetColorBySearch(ByRef Nodes As TreeNodeCollection, ByVal SearchTxt As String, ByVal SearchDescription As String, Optional IsRecursiveCall As Boolean = False)
        If Not IsRecursiveCall Then
            TreeNodeSetColorReset(Nodes)
            TREE_OOCObjectStructure.SuspendLayout()
            pSearchFirstNode = Nothing
        End If

        If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
            For Each myNode As TreeNode In Nodes
                If myNode.Nodes IsNot Nothing Then
                    TreeNodeSetColorBySearch(myNode.Nodes, SearchTxt, SearchDescription, True)
                End If
                ' Like uses the search text as a pattern on both uppercased sides, so the test
                ' ignores case. A term without wildcards must equal the whole node text: "PIPE"
                ' does not match "Pipe 12", but "PIPE*" does.
                If myNode.Text.ToUpper Like SearchTxt.ToUpper Then
                    myNode.BackColor = pSearchResBackColor
                ElseIf SearchDescription IsNot Nothing AndAlso SearchDescription.Length > 0 AndAlso myNode.ToolTipText IsNot Nothing AndAlso myNode.ToolTipText.Length > 0 AndAlso myNode.ToolTipText.ToUpper Like SearchDescription.ToUpper Then
                    myNode.BackColor = pSearchResBackColor
                Else
                    myNode.BackColor = pNodeDefBackColor
                End If
                ' Each match is expanded into view as it is found, and the first match found is
                ' remembered.
                If myNode.BackColor = pSearchResBackColor Then
                    If pSearchFirstNode Is Nothing Then
                        pSearchFirstNode = myNode
                    End If
                    myNode.EnsureVisible()
                End If
            Next myNode
        End If

        ' Setting this flag lets the next call to TreeNodeSetColorReset actually walk the tree.
        pTreeNodesAreColored = True

        ' Only the outermost call scrolls to the first match and resumes layout, pairing its
        ' single SuspendLayout.
        If Not IsRecursiveCall Then
            If pSearchFirstNode IsNot Nothing Then
                pSearchFirstNode.EnsureVisible()
                pSearchFirstNode = Nothing
            End If
            TREE_OOCObjectStructure.ResumeLayout()
        End If
    End Sub
    Private Sub TreeNodeSetColorReset(ByRef Nodes As TreeNodeCollection, Optional IsRecursiveCall As Boolean = False)
        ' Outside recursion, the walk is skipped when no coloring has been applied since the last
        ' reset.
        If pTreeNodesAreColored OrElse IsRecursiveCall Then

            If Not IsRecursiveCall Then
                TREE_OOCObjectStructure.SuspendLayout()
            End If

            If Nodes IsNot Nothing AndAlso Nodes.Count > 0 Then
                For Each myNode As TreeNode In Nodes
                    If myNode.Nodes IsNot Nothing Then
                        TreeNodeSetColorReset(myNode.Nodes, True)
                    End If
                    ' Only nodes whose color differs are written.
                    If myNode.BackColor <> pNodeDefBackColor Then
                        myNode.BackColor = pNodeDefBackColor
                    End If
                Next myNode
            End If

            If Not IsRecursiveCall Then
                TREE_OOCObjectStructure.ResumeLayout()
            End If

            pTreeNodesAreColored = False
        End If
    End Sub
#End Region

#Region "Exchange"
    ''' <summary>
    ''' This handles KeyUp despite its name; only Enter triggers a search.
    ''' </summary>
    Private Sub TXT_SearchStr_KeyPress(sender As Object, e As KeyEventArgs) Handles TXT_SearchStr.KeyUp
        If e.KeyCode = Keys.Enter Then
            PANSearch_ShowHide(False)
            Try
                ' The description pattern is the same text when the checkbox is ticked, otherwise
                ' an empty string, which disables description matching. IIf returns an Object,
                ' hence ToString.
                TreeNodeSetColorBySearch(TREE_OOCObjectStructure.Nodes, TXT_SearchStr.Text, IIf(CHK_SearchInNodeDescription.Checked, TXT_SearchStr.Text, "").ToString)
            Catch ex As ArgumentException
                ' An invalid Like pattern matches nothing; the suspended layout is resumed.
                TREE_OOCObjectStructure.ResumeLayout()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The getter reports only the export button, while the setter sets both buttons, so they stay
    ''' in step only when changed through this property.
    ''' </summary>
    Public Property ShpExchangeEnabled As Boolean
        Get
            Return CMD_Exchange_ShapeExport.Enabled
        End Get
        Set(value As Boolean)
            CMD_Exchange_ShapeExport.Enabled = value
            CMD_Exchange_ShapeImport.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' A setting value of 1 selects the FDO command, 2 selects the ISHSHP command, and any other
    ''' value starts nothing. Import reads the same ExportType setting as export.
    ''' </summary>
    Private Sub CMD_Exchange_ShapeImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Exchange_ShapeImport.Click
        'Exchange per ShapeFiles
        If My.Settings.OOCExchange_ExportType = 1 Then
            OOCDocCommands.OOCCommandStartFromInternal("OOCExchange_ShapeImportFromFDO")
        ElseIf My.Settings.OOCExchange_ExportType = 2 Then
            OOCDocCommands.OOCCommandStartFromInternal("OOCExchange_ShapeImportFromISHSHP")
        End If
    End Sub
    ''' <summary>
    ''' The same setting values choose the export command as in the import handler.
    ''' </summary>
    Private Sub CMD_Exchange_ShapeExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Exchange_ShapeExport.Click
        'Exchange per ShapeFiles
        If My.Settings.OOCExchange_ExportType = 1 Then
            OOCDocCommands.OOCCommandStartFromInternal("OOCExchange_ShapeExportToFDO")
        ElseIf My.Settings.OOCExchange_ExportType = 2 Then
            OOCDocCommands.OOCCommandStartFromInternal("OOCExchange_ShapeExportToISHSHP")
        End If
    End Sub
    ''' <summary>
    ''' DWG export always starts its command, without checking any setting.
    ''' </summary>
    Private Sub CMD_Exchange_DwgExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_Exchange_DwgExport.Click
        'Exchange per DWG
        OOCDocCommands.OOCCommandStartFromInternal("OOCExchange_DwgExport")
    End Sub
#End Region
End Class

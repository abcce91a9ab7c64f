' Lets the user build an ordered list of sub-objects for a configured object and, on OK, writes
' that list as prefixed attributes onto every geometry entry of the main attribute control. Set
' the OOCObject property first: it keeps the original and a working clone, and fills the list.
' Then call myShowAsDialog, which fills a tree of candidate objects and prunes it. The user drags
' tree nodes into the list, where they are reordered or deleted. On OK the list order becomes the
' clone's sub-object collection, and pPropertiesChanged decides whether the geometry attributes
' are rewritten.
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific
Public Class F_OOCMultipleObjects
    Private pOOCObjectTreeNodes As TreeNodeCollection = Nothing
    ''' <summary>
    ''' Object as handed to the OOCObject setter; myShowAsDialog does nothing while it is Nothing,
    ''' and its theme drives the tree filtering.
    ''' </summary>
    Private pOOCObjectOrig As OOCConfig.OOCConfigData.OOCObject
    ''' <summary>
    ''' Working clone edited by the dialog; its sub-object collection is rebuilt from the list on
    ''' OK.
    ''' </summary>
    Private pOOCObjectMod As OOCConfig.OOCConfigData.OOCObject
    Private pButtonPressedOK As Boolean = False
    ''' <summary>
    ''' Reset at each dialog start and set by drops and list edits; only when it is True are the
    ''' geometry attributes rewritten.
    ''' </summary>
    Friend pPropertiesChanged As Boolean = False
    Private Const AllowDoubles As Boolean = True

    ''' <summary>
    ''' Rewrites attributes only when MasterAttributes is given, something changed, and
    ''' MasterAttributes holds at least one geometry entry; the entries rewritten are those of the
    ''' main UI's attribute control.
    ''' </summary>
    Public Sub myShowAsDialog(ByVal MasterAttributes As TORTERIO.OOC.UC_OOCAttributes)
        pPropertiesChanged = False

        ' Needs a prior OOCObject assignment and at least one tree node surviving the pruning;
        ' otherwise the dialog is not shown at all.
        If pOOCObjectOrig IsNot Nothing AndAlso updateTreeView() Then


            '== AttributeColl und SubObjectsColl ===
            Call convertMainAttsToSubAtts()

            Call setButtonEnable()


            ' Both the dialog result and the flag from CMD_OK_Click must agree, and an empty list
            ' is treated like a cancel.
            If Me.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso pButtonPressedOK AndAlso LST_OOCSubObjects.Items.Count > 0 Then
                ' List order is authoritative: the collection is rebuilt from the item Tags, so
                ' drops and moves only take effect through the list.
                pOOCObjectMod.OOCSubObjects = New Collection
                For Each objItem As ListViewItem In LST_OOCSubObjects.Items
                    pOOCObjectMod.OOCSubObjects.Add(CType(objItem.Tag, OOCConfig.OOCConfigData.OOCObject))
                Next
                Call convertSubAttsToMainAtts()

                '=== Änderungen in alle selektierten OOCObjekte übernehmen ===
                If MasterAttributes IsNot Nothing AndAlso pPropertiesChanged AndAlso
                   MasterAttributes.OOCGeomInfoColl IsNot Nothing AndAlso MasterAttributes.OOCGeomInfoColl.GetLength(0) > 0 Then

                    ' Old sub-object attributes are dropped before the current ones are appended,
                    ' so repeated runs do not accumulate entries.
                    For Each objOOCGeomInfo As OOCAcad.OOCGeomInfo In OOCAcad.OOC_UiMain.OOCMainUI.UC_OOCAttributes.OOCGeomInfoColl
                        If objOOCGeomInfo.OOCAttributes Is Nothing Then
                            objOOCGeomInfo.OOCAttributes = New Collection
                        Else
                            Dim counter, i As Integer
                            Dim CurAtt As OOCKernel.TORTERIOAttribute
                            counter = objOOCGeomInfo.OOCAttributes.Count
                            ' Walks backwards because the VB Collection is 1-based and Remove
                            ' shifts later items down, which would skip entries in a forward loop.
                            For i = counter To 1 Step -1
                                CurAtt = CType(objOOCGeomInfo.OOCAttributes(i), OOCKernel.TORTERIOAttribute)
                                If CurAtt.Name.StartsWith("OOCSubObj") Then
                                    objOOCGeomInfo.OOCAttributes.Remove(i)
                                End If
                            Next
                        End If
                        For Each TmpSubObject As OOCConfig.OOCConfigData.OOCObject In pOOCObjectMod.OOCSubObjects
                            ' Each sub-object gets a marker attribute with an empty value. Each of
                            ' its attributes is then keyed as marker plus "||||" plus name,
                            ' carrying its default value. For ID 7 with attribute Width defaulting
                            ' to 10, this gives "OOCSubObj||||7" = "" and
                            ' "OOCSubObj||||7||||Width" = "10".
                            Dim qualifiedName As String = "OOCSubObj||||" & TmpSubObject.ID.ToString
                            objOOCGeomInfo.OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(qualifiedName, ""))
                            If TmpSubObject.OOCAttributeColl IsNot Nothing AndAlso TmpSubObject.OOCAttributeColl.Count > 0 Then
                                For Each TmpOOCAtt As OOCConfig.OOCConfigData.OOCObjectAttribute In TmpSubObject.OOCAttributeColl
                                    objOOCGeomInfo.OOCAttributes.Add(New OOCKernel.TORTERIOAttribute(qualifiedName & "||||" & TmpOOCAtt("Name").ToString, TmpOOCAtt("ValDefault").ToString))
                                Next
                            End If

                        Next
                        ' Signals the geometry entry once, after all its attributes have been
                        ' replaced.
                        objOOCGeomInfo.AttChanged()
                    Next
                End If
            Else
                ' A closed dialog, a non-OK result or an empty list all leave the form in the
                ' cancelled state.
                pButtonPressedOK = False
            End If
        Else
            pButtonPressedOK = False
        End If
    End Sub

    Private Sub convertSubAttsToMainAtts()
        If pOOCObjectMod Is Nothing Then Exit Sub
        If pOOCObjectMod.OOCSubObjects Is Nothing OrElse pOOCObjectMod.OOCSubObjects.Count <= 0 Then Exit Sub
    End Sub
    Private Sub convertMainAttsToSubAtts()
    End Sub

    '=============================================================================================================
    ' Properties
    '=============================================================================================================
    Public Property OOCObject() As OOCConfig.OOCConfigData.OOCObject
        Get
            ' Returns Nothing whenever the embedded attribute control reports cancel, even if a
            ' working clone exists.
            If Me.UC_OOCAttributes.ButtonPressed_CANCEL Then Return Nothing
            Return pOOCObjectMod
        End Get
        Set(value As OOCConfig.OOCConfigData.OOCObject)
            Try
                ' Clones the incoming object, so edits stay off the caller's instance until OK is
                ' handled.
                pOOCObjectOrig = value
                If value IsNot Nothing Then
                    CMD_OOCObjectMaster_ShowAtts.Text = value.Description
                    pOOCObjectMod = value.Clone
                    Me.UC_OOCAttributes.OOCObject = pOOCObjectMod
                    ' Each list item's Tag holds the clone's own sub-object, and myShowAsDialog
                    ' reads the objects back from these Tags. Items are added without clearing the
                    ' list first.
                    If pOOCObjectMod.OOCSubObjects IsNot Nothing AndAlso pOOCObjectMod.OOCSubObjects.Count > 0 Then
                        For Each TmpSubObject As OOCConfig.OOCConfigData.OOCObject In pOOCObjectMod.OOCSubObjects
                            Dim objLVItem As New ListViewItem(TmpSubObject.Name)
                            objLVItem.Tag = TmpSubObject
                            LST_OOCSubObjects.Items.Add(objLVItem).Focused = True
                        Next
                    End If
                Else
                    pOOCObjectMod = Nothing
                    Me.UC_OOCAttributes.OOCObject = pOOCObjectMod
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property ButtonPressed_OK() As Boolean
        Get
            Return pButtonPressedOK
        End Get
        Set(value As Boolean)
            pButtonPressedOK = value
        End Set
    End Property

    Public ReadOnly Property ButtonPressed_CANCEL() As Boolean
        Get
            ' Plain negation of the OK flag, so it reads True before any button has been pressed.
            Return Not pButtonPressedOK
        End Get
    End Property

    '=============================================================================================================
    ' Subs
    '=============================================================================================================
    Private Function updateTreeView() As Boolean
        ' Clearing first keeps repeated calls from stacking a second copy of the tree.
        If TREE_OOCObjectStructure.Nodes IsNot Nothing AndAlso TREE_OOCObjectStructure.Nodes.Count > 0 Then TREE_OOCObjectStructure.Nodes.Clear()
        If pOOCObjectOrig IsNot Nothing Then
            ' Fills the tree from the global configuration. The two passes below then prune it,
            ' and the order matters: the second pass only collapses roots left after the first has
            ' removed leaves.
            OOCAcad.OOC_UiMain.OOCConfigData.OOCObjectsToTree(TREE_OOCObjectStructure.Nodes, False, False, False, False, False)
            checkNodesForDisplay1(TREE_OOCObjectStructure.Nodes)
            checkNodesForDisplay2(TREE_OOCObjectStructure.Nodes)
        End If
        ' True only when at least one node survives the pruning.
        Return TREE_OOCObjectStructure.Nodes IsNot Nothing AndAlso TREE_OOCObjectStructure.Nodes.Count > 0
    End Function

    ''' <summary>
    ''' Removes leaf nodes that cannot be used as sub-objects. Children are checked first, so a
    ''' branch whose children were all removed becomes a leaf and is tested itself. A leaf survives
    ''' only if its Tag is an object with a theme and DefThemeTypeVID 3. When the original requires
    ''' sub-objects of the same theme, the theme ID must match. It also needs at least one draw
    ''' function.
    ''' </summary>
    Private Sub checkNodesForDisplay1(ByRef Nodes As TreeNodeCollection)
        ' Any runtime error skips the failing statement and the loop carries on.
        On Error Resume Next
        If Nodes Is Nothing OrElse Nodes.Count <= 0 Then Exit Sub
        ' Backward iteration keeps Remove from shifting nodes that have not been visited yet.
        For i As Integer = (Nodes.Count - 1) To 0 Step -1
            Dim TmpNode As TreeNode = Nodes(i)
            checkNodesForDisplay1(TmpNode.Nodes)
            If TmpNode.Nodes Is Nothing OrElse TmpNode.Nodes.Count = 0 Then
                Dim tmpOOCObject As OOCConfig.OOCConfigData.OOCObject = TryCast(TmpNode.Tag, OOCConfig.OOCConfigData.OOCObject)
                If tmpOOCObject Is Nothing Then
                    TmpNode.Remove()
                Else
                    If tmpOOCObject.OOCTheme Is Nothing Then
                        TmpNode.Remove()
                    Else
                        If Not tmpOOCObject.OOCTheme.DefThemeTypeVID = 3 Then
                            TmpNode.Remove()
                        Else
                            If pOOCObjectOrig.HoldsSubObjectsSameTheme Then
                                If Not tmpOOCObject.OOCTheme.ID = pOOCObjectOrig.OOCTheme.ID Then
                                    TmpNode.Remove()
                                    ' Cleared so the draw-function test below is skipped for a
                                    ' node that is already removed.
                                    tmpOOCObject = Nothing
                                End If
                            End If
                            If tmpOOCObject IsNot Nothing Then
                                If tmpOOCObject.OOCDrawFuncColl.Count = 0 Then
                                    TmpNode.Remove()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Collapses a lone root that is not a themed object, replacing it with its children until the
    ''' top level has several nodes or a real object. Example: a single untagged root with children
    ''' A and B leaves A and B at the top. A root with one child repeats the step.
    ''' </summary>
    Private Sub checkNodesForDisplay2(ByRef Nodes As TreeNodeCollection)
        On Error Resume Next
        If Nodes.Count = 1 Then
            If Nodes(0).Tag Is Nothing OrElse DirectCast(Nodes(0).Tag, OOCConfig.OOCConfigData.OOCObject).OOCTheme Is Nothing Then
                ' A root with no children gives an empty array, so the root simply disappears and
                ' the recursion stops at count zero.
                Dim objNodes(0 To Nodes(0).Nodes.Count - 1) As TreeNode
                Nodes(0).Nodes.CopyTo(objNodes, 0)
                Nodes(0).Remove()
                Nodes.AddRange(objNodes)
                Call checkNodesForDisplay2(Nodes)
            End If
        End If
        On Error GoTo 0
    End Sub


    '=============================================================================================================
    ' Befehle
    '=============================================================================================================
    Public Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As System.Drawing.Point
        Dim CenterPoint As System.Drawing.Point = Nothing

        '=== Position relativ zu Autocad-Fenster setzen ===
        CenterPoint = getAppWindowLocation(AcadWindow)
        Dim AcadSize As System.Drawing.Size = getAppWindowSize(AcadWindow)

        '=== Position in Acad-Fenstermitte setzen ===
        CenterPoint += New System.Drawing.Size(CInt(AcadSize.Width / 2), CInt(AcadSize.Height / 2))
        ' Centres the form over the AutoCAD window. For a window at (100,50) of size 1200x800 and
        ' a form 400x300, the result is (100+600-200, 50+400-150) = (500,300).
        CenterPoint -= New System.Drawing.Size(CInt(Me.Width / 2), CInt(Me.Height / 2))
        Me.Location = CenterPoint
        Return CenterPoint
    End Function


    '=============================================================================================================
    ' CMD-Button Klicks
    '=============================================================================================================
    Private Sub CMD_Cancel_Click(sender As System.Object, e As System.EventArgs) Handles CMD_Cancel.Click
        ' The flag records which button was used, because myShowAsDialog checks it alongside the
        ' dialog result.
        pButtonPressedOK = False
        Me.Hide()
    End Sub
    Private Sub CMD_OK_Click(sender As System.Object, e As System.EventArgs) Handles CMD_OK.Click
        pButtonPressedOK = True
        Me.Hide()
    End Sub

    Private Sub TREE_OOCObjectStructure_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles TREE_OOCObjectStructure.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Try
                Dim tmpNode As TreeNode = TREE_OOCObjectStructure.GetNodeAt(e.Location)

                If tmpNode IsNot Nothing Then
                    TREE_OOCObjectStructure.SelectedNode = tmpNode
                    ' A Tag that is not an object makes DirectCast throw, which the empty Catch
                    ' ignores, so such nodes simply cannot be dragged.
                    Dim objOOCObject As OOCConfig.OOCConfigData.OOCObject = DirectCast(tmpNode.Tag, OOCConfig.OOCConfigData.OOCObject)
                    ' Only objects with draw functions can be dragged, matching the leaf rule of
                    ' the tree pruning.
                    If objOOCObject IsNot Nothing AndAlso objOOCObject.OOCDrawFuncColl.Count > 0 Then
                        TREE_OOCObjectStructure.DoDragDrop(objOOCObject, DragDropEffects.Copy)
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub LST_OOCSubObjects_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles LST_OOCSubObjects.DragDrop
        If e.Data Is Nothing OrElse e.Data.GetData(GetType(OOCConfig.OOCConfigData.OOCObject)) Is Nothing Then Exit Sub

        '=== Drag it Sub Object in die Liste ===
        Dim objSubObject As OOCConfig.OOCConfigData.OOCObject = DirectCast(e.Data.GetData(GetType(OOCConfig.OOCConfigData.OOCObject)), OOCConfig.OOCConfigData.OOCObject).Clone
        Dim doAdd As Boolean = True
        Dim doMove As Boolean = False
        If doAdd Then
            Dim ToAddLVItem As New ListViewItem(objSubObject.Name)
            ToAddLVItem.Tag = objSubObject
            ' Goes through the OOCObject property, so the collection belongs to the working clone.
            If OOCObject.OOCSubObjects Is Nothing Then OOCObject.OOCSubObjects = New Collection
            OOCObject.OOCSubObjects.Add(objSubObject)
            LST_OOCSubObjects.Items.Add(ToAddLVItem).Focused = True
            pPropertiesChanged = True
        End If
        Me.LST_OOCSubObjects.Focus()
        Call Me.setButtonEnable()
    End Sub

    Private Sub LST_OOCSubObjects_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles LST_OOCSubObjects.DragOver
        '=== Drag it Sub Object in die Liste ===
        e.Effect = DragDropEffects.Copy
    End Sub

    ''' <summary>
    ''' One handler for all three buttons, dispatched by the sender's control name.
    ''' </summary>
    Private Sub CMD_SubObject_ListEdit(sender As Object, e As System.EventArgs) Handles CMD_SubObject_MoveUp.Click, CMD_SubObject_MoveDown.Click, CMD_SubObject_Delete.Click
        '=== nur ein Object kann selectiert sein, daher gibt es maximal 1 selected itm ===
        If LST_OOCSubObjects.Items.Count <= 0 OrElse LST_OOCSubObjects.SelectedItems.Count <= 0 Then Exit Sub
        Dim selectListItm As ListViewItem = LST_OOCSubObjects.SelectedItems(0)
        Dim FocusItem As Integer = -1

        Select Case CType(sender, Control).Name
            Case CMD_SubObject_MoveDown.Name
                If selectListItm.Index < LST_OOCSubObjects.Items.Count - 1 Then
                    FocusItem = selectListItm.Index + 1
                    ' Moving down inserts a copy two places ahead and then removes the original.
                    ' For an item at index 1, the copy goes in at 3 and the removal shifts it to
                    ' 2, matching FocusItem.
                    selectListItm.ListView.Items.Insert(selectListItm.Index + 2, CType(selectListItm.Clone, ListViewItem))
                    selectListItm.Remove()
                    pPropertiesChanged = True
                End If
            Case CMD_SubObject_MoveUp.Name
                If selectListItm.Index > 0 Then
                    FocusItem = selectListItm.Index - 1
                    ' Moving up inserts the copy before the neighbour. The original shifts one
                    ' place down and is removed, leaving the copy at Index-1.
                    selectListItm.ListView.Items.Insert(selectListItm.Index - 1, CType(selectListItm.Clone, ListViewItem))
                    pPropertiesChanged = True
                    selectListItm.Remove()
                End If
            Case CMD_SubObject_Delete.Name
                pPropertiesChanged = True
                ' Deleting sets no FocusItem, so nothing is reselected afterwards.
                selectListItm.Remove()
        End Select
        If FocusItem >= 0 Then LST_OOCSubObjects.Items(FocusItem).Selected = True
        Call Me.setButtonEnable()
        LST_OOCSubObjects.Focus()
    End Sub

    ''' <summary>
    ''' Enables buttons by item count alone: Delete needs one item, and moving needs at least two.
    ''' </summary>
    Private Sub setButtonEnable()
        Me.CMD_SubObject_MoveUp.Enabled = False
        Me.CMD_SubObject_MoveDown.Enabled = False
        Me.CMD_SubObject_Delete.Enabled = False

        Select Case Me.LST_OOCSubObjects.Items.Count
            Case 0
                Exit Sub
            Case 1
                Me.CMD_SubObject_Delete.Enabled = True
            Case Is > 1
                Me.CMD_SubObject_Delete.Enabled = True
                Me.CMD_SubObject_MoveUp.Enabled = True
                Me.CMD_SubObject_MoveDown.Enabled = True
        End Select
    End Sub

    Private pSelectedItemPrevious As ListViewItem = Nothing
    Private Sub LST_OOCSubObjects_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles LST_OOCSubObjects.SelectedIndexChanged
        Try
            If pSelectedItemPrevious IsNot Nothing Then
                pSelectedItemPrevious.Tag = Me.UC_OOCAttributes.OOCObject
            End If

            ' Loads the selected item's object into the attribute control for editing; with no
            ' selection the control is emptied.
            If LST_OOCSubObjects.SelectedItems.Count > 0 Then
                Dim SelectOOCItem As ListViewItem = LST_OOCSubObjects.SelectedItems(0)
                If SelectOOCItem IsNot Nothing Then
                    Me.UC_OOCAttributes.OOCObject = CType(SelectOOCItem.Tag, OOCConfig.OOCConfigData.OOCObject)
                End If
            Else
                Me.UC_OOCAttributes.OOCObject = Nothing
            End If
        Catch ex As Exception
            ' do nothing if sth went wrong, bevor sth else is done.............
        End Try
    End Sub

    Private Sub CMD_OOCObjectMaster_ShowAtts_Click(sender As System.Object, e As System.EventArgs) Handles CMD_OOCObjectMaster_ShowAtts.Click
        ' Shows the working clone of the master object in the attribute control again, in place of
        ' any sub-object selected before.
        Me.UC_OOCAttributes.OOCObject = pOOCObjectMod
    End Sub

End Class

Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.OOC.OOCConfig.OOCConfigData

''' <summary>
''' Theme and display configuration editor hosted by F_OOCConfig. The tree shows themes, their
''' objects with attribute definitions and draw functions, and the display representations; the
''' PropertyGrid edits the selected item. Edits change the loaded configuration at once, SaveAll
''' writes them (and the deletions) to the configuration database.
''' </summary>
Public Class UC_OOCConfig

    Private pConfigData As OOCConfig.OOCConfigData
    Private pChangesNotSaved As Boolean = False
    Private pObjectStructureChanged As Boolean = False
    Private pDeleted As New List(Of Object)
    Private pIDBeforeEdit As Object ' the selected attribute definition's ID, set back after an edit of it

#Region "Properties"
    ''' <summary>
    ''' The configuration to edit. Setting it (also Nothing) starts a new editing session: the
    ''' tree is rebuilt and the change flags are cleared.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ConfigData As OOCConfig.OOCConfigData
        Get
            Return pConfigData
        End Get
        Set(value As OOCConfig.OOCConfigData)
            pConfigData = value
            pChangesNotSaved = False
            pObjectStructureChanged = False
            pDeleted.Clear()
            fillTree(Nothing)
        End Set
    End Property

    ''' <summary>
    ''' True while edits exist that SaveAll has not written.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ChangesNotSaved As Boolean
        Get
            Return pChangesNotSaved
        End Get
    End Property

    ''' <summary>
    ''' True when themes, objects or attribute definitions were added, removed or renamed in
    ''' this session, so the configuration and the kernels have to be read again.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ObjectStructureChanged As Boolean
        Get
            Return pObjectStructureChanged
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Writes all edits to the configuration database. Returns True when nothing was to be
    ''' saved or everything was written.
    ''' </summary>
    Public Function SaveAll() As Boolean
        If pConfigData Is Nothing Then Return True
        Dim tOK As Boolean = pConfigData.saveChanges(pDeleted)
        If tOK Then
            pChangesNotSaved = False
            L_Status.Text = "gesichert " & Now.ToString("HH:mm:ss")
        Else
            L_Status.Text = "Fehler beim Sichern"
        End If
        Return tOK
    End Function

    Public Sub myFinalize()
        PG_Config.SelectedObject = Nothing
        TREE_Config.Nodes.Clear()
        pConfigData = Nothing
        pDeleted.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds the tree and selects the node of SelectItem (if given).
    ''' </summary>
    Private Sub fillTree(SelectItem As Object)
        TREE_Config.BeginUpdate()
        TREE_Config.Nodes.Clear()
        PG_Config.SelectedObject = Nothing
        If pConfigData IsNot Nothing Then
            pConfigData.OOCObjectsToTree(TREE_Config.Nodes, True, True, True, True, False)
            If SelectItem IsNot Nothing Then
                Dim tNode As TreeNode = findNode(TREE_Config.Nodes, SelectItem)
                If tNode IsNot Nothing Then
                    tNode.EnsureVisible()
                    TREE_Config.SelectedNode = tNode
                End If
            End If
        End If
        TREE_Config.EndUpdate()
        setButtonEnable()
    End Sub

    Private Function findNode(Nodes As TreeNodeCollection, Item As Object) As TreeNode
        For Each tNode As TreeNode In Nodes
            If tNode.Tag Is Item Then Return tNode
            Dim tFound As TreeNode = findNode(tNode.Nodes, Item)
            If tFound IsNot Nothing Then Return tFound
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The item of the selected node or of the nearest parent node holding an item of type T.
    ''' </summary>
    Private Function selectedItemOf(Of T As Class)() As T
        Dim tNode As TreeNode = TREE_Config.SelectedNode
        Do While tNode IsNot Nothing
            If TypeOf tNode.Tag Is T Then Return CType(tNode.Tag, T)
            tNode = tNode.Parent
        Loop
        Return Nothing
    End Function

    Private Sub setButtonEnable()
        Dim tHasConfig As Boolean = pConfigData IsNot Nothing
        Dim tSelected As Object = If(TREE_Config.SelectedNode Is Nothing, Nothing, TREE_Config.SelectedNode.Tag)
        CMD_ThemeAdd.Enabled = tHasConfig
        CMD_ObjectAdd.Enabled = tHasConfig AndAlso selectedItemOf(Of OOCTheme)() IsNot Nothing
        CMD_AttributeAdd.Enabled = tHasConfig AndAlso selectedItemOf(Of OOCObject)() IsNot Nothing
        CMD_DrawFuncAdd.Enabled = CMD_AttributeAdd.Enabled
        CMD_ItemDelete.Enabled = tHasConfig AndAlso (TypeOf tSelected Is OOCTheme OrElse TypeOf tSelected Is OOCObject OrElse
                                                      TypeOf tSelected Is OOCObjectAttribute OrElse TypeOf tSelected Is OOCObjectDrawFunc)
        CMD_SaveAll.Enabled = tHasConfig
    End Sub

    Private Sub setChanged(StructureChanged As Boolean)
        pChangesNotSaved = True
        If StructureChanged Then pObjectStructureChanged = True
        L_Status.Text = "nicht gesichert"
    End Sub
#End Region

#Region "Events"
    Private Sub TREE_Config_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TREE_Config.AfterSelect
        PG_Config.SelectedObject = If(e.Node Is Nothing, Nothing, e.Node.Tag)
        If TypeOf PG_Config.SelectedObject Is OOCObjectAttribute Then pIDBeforeEdit = CType(PG_Config.SelectedObject, OOCObjectAttribute)("ID")
        setButtonEnable()
    End Sub

    Private Sub PG_Config_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles PG_Config.PropertyValueChanged
        Dim tItem As Object = PG_Config.SelectedObject
        Dim tPropName As String = If(e.ChangedItem Is Nothing OrElse e.ChangedItem.PropertyDescriptor Is Nothing, "", e.ChangedItem.PropertyDescriptor.Name)
        Dim tStructure As Boolean = False
        Try
            If TypeOf tItem Is OOCObjectAttribute Then
                CType(tItem, OOCObjectAttribute).pChanged = True
                If tPropName = "ID" Then
                    ' The ID identifies the row in the database and is not edited (Mono's grid passes the new value as e.OldValue).
                    CType(tItem, OOCObjectAttribute)("ID") = pIDBeforeEdit
                    PG_Config.Refresh()
                ElseIf tPropName = "Name" Then
                    ' The attribute collection is keyed by name.
                    pConfigData.rekeyAttributes(selectedItemOf(Of OOCObject)())
                    tStructure = True
                End If
            ElseIf TypeOf tItem Is OOCTheme OrElse TypeOf tItem Is OOCObject Then
                tStructure = (tPropName = "Name" OrElse tPropName = "DefThemeTypeVID" OrElse tPropName = "DefaultObjectVID" OrElse tPropName = "OOCLayerName")
            ElseIf TypeOf tItem Is OOCObjectDrawFunc Then
                tStructure = (tPropName = "DispReprVID" OrElse tPropName = "DefDrawFuncName")
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(ex.Message, ex, TORTERIOMessaging.MsgTypes.Error, True, Nothing)
        End Try
        setChanged(tStructure)
        If TREE_Config.SelectedNode IsNot Nothing AndAlso (tPropName = "Name" OrElse tPropName = "DispReprVID" OrElse tPropName = "DefDrawFuncName") Then
            fillTree(tItem)
        End If
    End Sub

    Private Sub CMD_ThemeAdd_Click(sender As Object, e As EventArgs) Handles CMD_ThemeAdd.Click
        If pConfigData Is Nothing Then Exit Sub
        Dim tTheme As OOCTheme = pConfigData.addTheme()
        setChanged(True)
        fillTree(tTheme)
    End Sub

    Private Sub CMD_ObjectAdd_Click(sender As Object, e As EventArgs) Handles CMD_ObjectAdd.Click
        addBelowSelected(Of OOCTheme)(Function(tTheme) pConfigData.addObject(tTheme), True)
    End Sub

    Private Sub CMD_AttributeAdd_Click(sender As Object, e As EventArgs) Handles CMD_AttributeAdd.Click
        addBelowSelected(Of OOCObject)(Function(tObj) pConfigData.addAttribute(tObj), True)
    End Sub

    Private Sub CMD_DrawFuncAdd_Click(sender As Object, e As EventArgs) Handles CMD_DrawFuncAdd.Click
        addBelowSelected(Of OOCObject)(Function(tObj) pConfigData.addDrawFunc(tObj), False)
    End Sub

    ''' <summary>
    ''' Adds a new item (AddItem) below the selected item of type T, marks the configuration changed and shows the item in the tree.
    ''' </summary>
    Private Sub addBelowSelected(Of T As Class)(AddItem As Func(Of T, Object), StructureChanged As Boolean)
        Dim tOwner As T = selectedItemOf(Of T)()
        If pConfigData Is Nothing OrElse tOwner Is Nothing Then Exit Sub
        Dim tItem As Object = AddItem(tOwner)
        setChanged(StructureChanged)
        fillTree(tItem)
    End Sub

    Private Sub CMD_ItemDelete_Click(sender As Object, e As EventArgs) Handles CMD_ItemDelete.Click
        If pConfigData Is Nothing OrElse TREE_Config.SelectedNode Is Nothing Then Exit Sub
        Dim tItem As Object = TREE_Config.SelectedNode.Tag
        Dim tOwner As OOCObject = Nothing
        If TREE_Config.SelectedNode.Parent IsNot Nothing Then tOwner = TryCast(TREE_Config.SelectedNode.Parent.Tag, OOCObject)
        If MsgBox("'" & TREE_Config.SelectedNode.Text & "' löschen?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        If pConfigData.removeItem(tItem, tOwner, pDeleted) Then
            setChanged(Not TypeOf tItem Is OOCObjectDrawFunc)
            fillTree(If(TREE_Config.SelectedNode.Parent Is Nothing, Nothing, TREE_Config.SelectedNode.Parent.Tag))
        End If
    End Sub

    Private Sub CMD_SaveAll_Click(sender As Object, e As EventArgs) Handles CMD_SaveAll.Click
        Cursor = Cursors.WaitCursor
        If Not SaveAll() Then
            TORTERIOMessaging.MessagesShow(0)
        End If
        Cursor = Cursors.Default
    End Sub
#End Region

End Class

Partial Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_OOCMainUI))
        Me.PAN_Main = New System.Windows.Forms.Panel()
        Me.PAN_TreeAndHistory = New System.Windows.Forms.Panel()
        Me.PAN_Search = New System.Windows.Forms.Panel()
        Me.CHK_SearchInNodeDescription = New System.Windows.Forms.CheckBox()
        Me.TXT_SearchStr = New System.Windows.Forms.TextBox()
        Me.L_Search = New System.Windows.Forms.Label()
        Me.TREE_OOCObjectStructure = New System.Windows.Forms.TreeView()
        Me.IMGLST_MainTree = New System.Windows.Forms.ImageList(Me.components)
        Me.SPLIT_TreeAndProperties = New System.Windows.Forms.Splitter()
        Me.PAN_SelectedObjects = New System.Windows.Forms.Panel()
        Me.UC_OOCAttributes = New TORTERIO.OOC.UC_OOCAttributes()
        Me.SPLIT_PropertiesAndHistory = New System.Windows.Forms.Splitter()
        Me.LST_History = New System.Windows.Forms.ListBox()
        Me.PAN_HilfsLayer = New System.Windows.Forms.Panel()
        Me.CMD_GeomTemp_BufferCreate = New System.Windows.Forms.Button()
        Me.CMD_GeomEdit_PLineReorder = New System.Windows.Forms.Button()
        Me.CMD_GeomEdit_PLineBreak = New System.Windows.Forms.Button()
        Me.CMD_GeomEdit_PLineVertexAdd = New System.Windows.Forms.Button()
        Me.CMD_GeomTemp_CenterLine = New System.Windows.Forms.Button()
        Me.CMD_GeomTemp_FollowLine = New System.Windows.Forms.Button()
        Me.CMD_GeomTemp_TopoClean = New System.Windows.Forms.Button()
        Me.CMD_GeomTemp_GPoly = New System.Windows.Forms.Button()
        Me.CMD_LayerTemp_ObjectsErase = New System.Windows.Forms.Button()
        Me.CMD_LayerTemp_ObjectsHighlight = New System.Windows.Forms.Button()
        Me.CMD_LayerTemp_MoveObjectsTo = New System.Windows.Forms.Button()
        Me.CMD_LayerTemp_Set = New System.Windows.Forms.Button()
        Me.CHK_DrawEdit_SelectType = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.COMB_DrawEdit_ActionType = New System.Windows.Forms.ComboBox()
        Me.TSMain_PanelOnOff = New System.Windows.Forms.ToolStrip()
        Me.TSMain_PanelOnOff_Properties = New System.Windows.Forms.ToolStripButton()
        Me.TSMain_PanelOnOff_History = New System.Windows.Forms.ToolStripButton()
        Me.PAN_DistTop = New System.Windows.Forms.Panel()
        Me.ToolTipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.TXT_AnnotationCreate_ScalesToShow = New System.Windows.Forms.TextBox()
        Me.CMD_DrawEdit_Annotate = New System.Windows.Forms.Button()
        Me.CMD_OOCGeomSelectAtPoint = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_AnnotationsSelect = New System.Windows.Forms.Button()
        Me.CMD_OOCGeomInfoAtPoint = New System.Windows.Forms.Button()
        Me.CMD_Exchange_DwgExport = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_AttMove = New System.Windows.Forms.Button()
        Me.CMD_Exchange_ShapeExport = New System.Windows.Forms.Button()
        Me.CMD_Exchange_ShapeImport = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_OOCPlot = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_DrawOrderRegen = New System.Windows.Forms.Button()
        Me.CMD_Drawing_ShowErrMsg = New System.Windows.Forms.Button()
        Me.CMD_Drawing_ShowIslands = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_Entwidmen = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_Island = New System.Windows.Forms.Button()
        Me.CMD_Drawing_CAD2KernelRepair = New System.Windows.Forms.Button()
        Me.CMD_DrawEdit_AreaReport = New System.Windows.Forms.Button()
        Me.CMD_DrawingDispRep_Delete = New System.Windows.Forms.Button()
        Me.CMD_OOCGeom_Highlight = New System.Windows.Forms.Button()
        Me.CMD_DrawingDispRep_Create = New System.Windows.Forms.Button()
        Me.PANMain_AcadTools = New System.Windows.Forms.Panel()
        Me.Label01 = New System.Windows.Forms.Label()
        Me.PAN_MainIcons = New System.Windows.Forms.Panel()
        Me.L_ConfigFileName = New System.Windows.Forms.Label()
        Me.PAN_AnnotationCreate = New System.Windows.Forms.Panel()
        Me.MenPop_OOCObjectTree = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenPop_HighLightOOCBasisGeom = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_HighLightOOCBasisGeom_byType = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_HighLightOOCBasisGeom_ByTheme = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_HighLightOOCBasisGeom_All = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_byType = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_byTypeFiltered = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_byTypeAndArea = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_byTheme = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_byThemeAndArea = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_Filtered = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_GeomGrip_All = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DissolveOOCBasisGeom = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_Dissolve_byTheme = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_Dissolve_All = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepErase = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepErase_byType = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepErase_byTheme = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepErase_all = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepRegen = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepRegen_byType = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepRegen_byTheme = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_DispRepRegen_all = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenPop_ShowIslands = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTipSubInfo = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel_RandUnten = New System.Windows.Forms.Panel()
        Me.PAN_Main.SuspendLayout()
        Me.PAN_TreeAndHistory.SuspendLayout()
        Me.PAN_Search.SuspendLayout()
        Me.PAN_SelectedObjects.SuspendLayout()
        Me.PAN_HilfsLayer.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TSMain_PanelOnOff.SuspendLayout()
        Me.PANMain_AcadTools.SuspendLayout()
        Me.PAN_MainIcons.SuspendLayout()
        Me.PAN_AnnotationCreate.SuspendLayout()
        Me.MenPop_OOCObjectTree.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_Main
        '
        Me.PAN_Main.Controls.Add(Me.PAN_TreeAndHistory)
        Me.PAN_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_Main.Location = New System.Drawing.Point(0, 155)
        Me.PAN_Main.Name = "PAN_Main"
        Me.PAN_Main.Size = New System.Drawing.Size(566, 641)
        Me.PAN_Main.TabIndex = 1
        '
        'PAN_TreeAndHistory
        '
        Me.PAN_TreeAndHistory.Controls.Add(Me.PAN_Search)
        Me.PAN_TreeAndHistory.Controls.Add(Me.L_Search)
        Me.PAN_TreeAndHistory.Controls.Add(Me.TREE_OOCObjectStructure)
        Me.PAN_TreeAndHistory.Controls.Add(Me.SPLIT_TreeAndProperties)
        Me.PAN_TreeAndHistory.Controls.Add(Me.PAN_SelectedObjects)
        Me.PAN_TreeAndHistory.Controls.Add(Me.SPLIT_PropertiesAndHistory)
        Me.PAN_TreeAndHistory.Controls.Add(Me.LST_History)
        Me.PAN_TreeAndHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_TreeAndHistory.Location = New System.Drawing.Point(0, 0)
        Me.PAN_TreeAndHistory.Name = "PAN_TreeAndHistory"
        Me.PAN_TreeAndHistory.Size = New System.Drawing.Size(566, 641)
        Me.PAN_TreeAndHistory.TabIndex = 0
        '
        'PAN_Search
        '
        Me.PAN_Search.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PAN_Search.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_Search.Controls.Add(Me.CHK_SearchInNodeDescription)
        Me.PAN_Search.Controls.Add(Me.TXT_SearchStr)
        Me.PAN_Search.Location = New System.Drawing.Point(2, 2)
        Me.PAN_Search.Name = "PAN_Search"
        Me.PAN_Search.Size = New System.Drawing.Size(523, 43)
        Me.PAN_Search.TabIndex = 9
        '
        'CHK_SearchInNodeDescription
        '
        Me.CHK_SearchInNodeDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_SearchInNodeDescription.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CHK_SearchInNodeDescription.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_SearchInNodeDescription.Location = New System.Drawing.Point(1, 22)
        Me.CHK_SearchInNodeDescription.Name = "CHK_SearchInNodeDescription"
        Me.CHK_SearchInNodeDescription.Size = New System.Drawing.Size(519, 18)
        Me.CHK_SearchInNodeDescription.TabIndex = 2
        Me.CHK_SearchInNodeDescription.Text = "Suchen in Beschreibung (PopUp-Text)"
        Me.ToolTipMain.SetToolTip(Me.CHK_SearchInNodeDescription, "zusätzlich suchen in Beschreibung")
        Me.ToolTipSubInfo.SetToolTip(Me.CHK_SearchInNodeDescription, "wenn aktiviert, dann wird der Suchtext zusätzlich in der" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Beschreibung der einzelnen Punkte i" & _
                "n der Baumstruktur gesucht.")
        Me.CHK_SearchInNodeDescription.UseVisualStyleBackColor = True
        '
        'TXT_SearchStr
        '
        Me.TXT_SearchStr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_SearchStr.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_SearchStr.Location = New System.Drawing.Point(1, 1)
        Me.TXT_SearchStr.Name = "TXT_SearchStr"
        Me.TXT_SearchStr.Size = New System.Drawing.Size(519, 20)
        Me.TXT_SearchStr.TabIndex = 0
        Me.ToolTipSubInfo.SetToolTip(Me.TXT_SearchStr, resources.GetString("TXT_SearchStr.ToolTip"))
        Me.ToolTipMain.SetToolTip(Me.TXT_SearchStr, "Suchtext")
        '
        'L_Search
        '
        Me.L_Search.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.L_Search.Image = My.Resources.Resources.Search_16x16
        Me.L_Search.Location = New System.Drawing.Point(546, 2)
        Me.L_Search.Name = "L_Search"
        Me.L_Search.Size = New System.Drawing.Size(18, 18)
        Me.L_Search.TabIndex = 10
        Me.ToolTipMain.SetToolTip(Me.L_Search, "Suchen")
        Me.ToolTipSubInfo.SetToolTip(Me.L_Search, "nach Text in OOC-Objekt-Struktur suchen")
        '
        'TREE_OOCObjectStructure
        '
        Me.TREE_OOCObjectStructure.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TREE_OOCObjectStructure.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TREE_OOCObjectStructure.FullRowSelect = True
        Me.TREE_OOCObjectStructure.HideSelection = False
        Me.TREE_OOCObjectStructure.ImageIndex = 0
        Me.TREE_OOCObjectStructure.ImageList = Me.IMGLST_MainTree
        Me.TREE_OOCObjectStructure.Indent = 19
        Me.TREE_OOCObjectStructure.ItemHeight = 14
        Me.TREE_OOCObjectStructure.Location = New System.Drawing.Point(0, 0)
        Me.TREE_OOCObjectStructure.Name = "TREE_OOCObjectStructure"
        Me.TREE_OOCObjectStructure.SelectedImageIndex = 0
        Me.TREE_OOCObjectStructure.ShowNodeToolTips = True
        Me.TREE_OOCObjectStructure.Size = New System.Drawing.Size(566, 374)
        Me.TREE_OOCObjectStructure.TabIndex = 3
        '
        'IMGLST_MainTree
        '
        Me.IMGLST_MainTree.ImageStream = CType(resources.GetObject("IMGLST_MainTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.IMGLST_MainTree.TransparentColor = System.Drawing.Color.Transparent
        Me.IMGLST_MainTree.Images.SetKeyName(0, "GeomType_None")
        Me.IMGLST_MainTree.Images.SetKeyName(1, "GeomType_Node")
        Me.IMGLST_MainTree.Images.SetKeyName(2, "GeomType_Arc")
        Me.IMGLST_MainTree.Images.SetKeyName(3, "GeomType_Polygon")
        Me.IMGLST_MainTree.Images.SetKeyName(4, "GeomType_PolygonOverlapping")
        '
        'SPLIT_TreeAndProperties
        '
        Me.SPLIT_TreeAndProperties.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SPLIT_TreeAndProperties.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.SPLIT_TreeAndProperties.Location = New System.Drawing.Point(0, 374)
        Me.SPLIT_TreeAndProperties.Name = "SPLIT_TreeAndProperties"
        Me.SPLIT_TreeAndProperties.Size = New System.Drawing.Size(566, 3)
        Me.SPLIT_TreeAndProperties.TabIndex = 5
        Me.SPLIT_TreeAndProperties.TabStop = False
        Me.SPLIT_TreeAndProperties.Tag = "SplitPercent:30"
        '
        'PAN_SelectedObjects
        '
        Me.PAN_SelectedObjects.Controls.Add(Me.UC_OOCAttributes)
        Me.PAN_SelectedObjects.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_SelectedObjects.Location = New System.Drawing.Point(0, 377)
        Me.PAN_SelectedObjects.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_SelectedObjects.Name = "PAN_SelectedObjects"
        Me.PAN_SelectedObjects.Size = New System.Drawing.Size(566, 207)
        Me.PAN_SelectedObjects.TabIndex = 8
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.ButtonsShow = False
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCAttributes.ManualAttributes = Nothing
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.OOCGeomInfoColl = Nothing
        Me.UC_OOCAttributes.OOCObject = Nothing
        Me.UC_OOCAttributes.SelectedObject = Nothing
        Me.UC_OOCAttributes.SelectedObjects = New Object(-1) {}
        Me.UC_OOCAttributes.ShowReadOnly = False
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(566, 207)
        Me.UC_OOCAttributes.TabIndex = 0
        '
        'SPLIT_PropertiesAndHistory
        '
        Me.SPLIT_PropertiesAndHistory.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.SPLIT_PropertiesAndHistory.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.SPLIT_PropertiesAndHistory.Location = New System.Drawing.Point(0, 584)
        Me.SPLIT_PropertiesAndHistory.Name = "SPLIT_PropertiesAndHistory"
        Me.SPLIT_PropertiesAndHistory.Size = New System.Drawing.Size(566, 3)
        Me.SPLIT_PropertiesAndHistory.TabIndex = 2
        Me.SPLIT_PropertiesAndHistory.TabStop = False
        Me.SPLIT_PropertiesAndHistory.Tag = "SplitPercent:30"
        '
        'LST_History
        '
        Me.LST_History.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LST_History.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.LST_History.FormattingEnabled = True
        Me.LST_History.Location = New System.Drawing.Point(0, 587)
        Me.LST_History.Name = "LST_History"
        Me.LST_History.Size = New System.Drawing.Size(566, 54)
        Me.LST_History.TabIndex = 1
        '
        'PAN_HilfsLayer
        '
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomTemp_BufferCreate)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomEdit_PLineReorder)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomEdit_PLineBreak)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomEdit_PLineVertexAdd)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomTemp_CenterLine)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomTemp_FollowLine)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomTemp_TopoClean)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_GeomTemp_GPoly)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_LayerTemp_ObjectsErase)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_LayerTemp_ObjectsHighlight)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_LayerTemp_MoveObjectsTo)
        Me.PAN_HilfsLayer.Controls.Add(Me.CMD_LayerTemp_Set)
        Me.PAN_HilfsLayer.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_HilfsLayer.Location = New System.Drawing.Point(0, 70)
        Me.PAN_HilfsLayer.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_HilfsLayer.Name = "PAN_HilfsLayer"
        Me.PAN_HilfsLayer.Size = New System.Drawing.Size(564, 26)
        Me.PAN_HilfsLayer.TabIndex = 10
        '
        'CMD_GeomTemp_BufferCreate
        '
        Me.CMD_GeomTemp_BufferCreate.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomTemp_BufferCreate.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomTemp_BufferCreate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomTemp_BufferCreate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomTemp_BufferCreate.Image = My.Resources.Resources.GeomBufferCreate03_16x16
        Me.CMD_GeomTemp_BufferCreate.Location = New System.Drawing.Point(211, 2)
        Me.CMD_GeomTemp_BufferCreate.Name = "CMD_GeomTemp_BufferCreate"
        Me.CMD_GeomTemp_BufferCreate.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomTemp_BufferCreate.TabIndex = 27
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomTemp_BufferCreate, "erzeugt einen Puffer als geschlossene Polyline rund um eine Polylinie." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomTemp_BufferCreate, resources.GetString("CMD_GeomTemp_BufferCreate.ToolTip"))
        '
        'CMD_GeomEdit_PLineReorder
        '
        Me.CMD_GeomEdit_PLineReorder.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomEdit_PLineReorder.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomEdit_PLineReorder.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomEdit_PLineReorder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomEdit_PLineReorder.Image = My.Resources.Resources.GeomEdit_PLineVertexReorder01_16x16
        Me.CMD_GeomEdit_PLineReorder.Location = New System.Drawing.Point(307, 2)
        Me.CMD_GeomEdit_PLineReorder.Name = "CMD_GeomEdit_PLineReorder"
        Me.CMD_GeomEdit_PLineReorder.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomEdit_PLineReorder.TabIndex = 24
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomEdit_PLineReorder, "umkehren der Zeichnungsrichtung einer OOC-Linie")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomEdit_PLineReorder, "Die Zeichnungsrichtung umkehren bedeutet für die Darstellung, daß z.B." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "eine linien" & _
                "begleitende Signatur in die andere Richtung zeigt.")
        '
        'CMD_GeomEdit_PLineBreak
        '
        Me.CMD_GeomEdit_PLineBreak.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomEdit_PLineBreak.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomEdit_PLineBreak.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomEdit_PLineBreak.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomEdit_PLineBreak.Image = My.Resources.Resources.GeomEdit_PLineBreak01_16x16
        Me.CMD_GeomEdit_PLineBreak.Location = New System.Drawing.Point(284, 2)
        Me.CMD_GeomEdit_PLineBreak.Name = "CMD_GeomEdit_PLineBreak"
        Me.CMD_GeomEdit_PLineBreak.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomEdit_PLineBreak.TabIndex = 23
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomEdit_PLineBreak, "Aufbrechen eines Linienzugs")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomEdit_PLineBreak, "Ein Linienzug wird in zwei Teile getrennt, dabei wird zuerst das OOC-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Element des Linienzugs" & _
                " gezeigt, dann der erste und der zweite Punkt" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(des auszulassenden Bereichs) festgelegt.")
        '
        'CMD_GeomEdit_PLineVertexAdd
        '
        Me.CMD_GeomEdit_PLineVertexAdd.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomEdit_PLineVertexAdd.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomEdit_PLineVertexAdd.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomEdit_PLineVertexAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomEdit_PLineVertexAdd.Image = My.Resources.Resources.GeomEdit_PLineVertexAdd01_16x16
        Me.CMD_GeomEdit_PLineVertexAdd.Location = New System.Drawing.Point(261, 2)
        Me.CMD_GeomEdit_PLineVertexAdd.Name = "CMD_GeomEdit_PLineVertexAdd"
        Me.CMD_GeomEdit_PLineVertexAdd.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomEdit_PLineVertexAdd.TabIndex = 22
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomEdit_PLineVertexAdd, "Fügt der OOC-Linie oder OOC-Flächengrenze einen Vertex hinzu")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomEdit_PLineVertexAdd, resources.GetString("CMD_GeomEdit_PLineVertexAdd.ToolTip"))
        '
        'CMD_GeomTemp_CenterLine
        '
        Me.CMD_GeomTemp_CenterLine.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomTemp_CenterLine.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomTemp_CenterLine.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomTemp_CenterLine.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomTemp_CenterLine.Image = My.Resources.Resources.GeomCenterLine02_16x16
        Me.CMD_GeomTemp_CenterLine.Location = New System.Drawing.Point(188, 2)
        Me.CMD_GeomTemp_CenterLine.Name = "CMD_GeomTemp_CenterLine"
        Me.CMD_GeomTemp_CenterLine.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomTemp_CenterLine.TabIndex = 21
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomTemp_CenterLine, "erzeugt basierend auf einer geschlossenen Polylinie eine Mittellinie." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomTemp_CenterLine, resources.GetString("CMD_GeomTemp_CenterLine.ToolTip"))
        '
        'CMD_GeomTemp_FollowLine
        '
        Me.CMD_GeomTemp_FollowLine.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomTemp_FollowLine.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomTemp_FollowLine.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomTemp_FollowLine.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomTemp_FollowLine.Image = My.Resources.Resources.GeomFollowLine02_16x16
        Me.CMD_GeomTemp_FollowLine.Location = New System.Drawing.Point(165, 2)
        Me.CMD_GeomTemp_FollowLine.Name = "CMD_GeomTemp_FollowLine"
        Me.CMD_GeomTemp_FollowLine.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomTemp_FollowLine.TabIndex = 20
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomTemp_FollowLine, "erzeugt mittles Linienverfolgung eine neue Polylinie")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomTemp_FollowLine, resources.GetString("CMD_GeomTemp_FollowLine.ToolTip"))
        '
        'CMD_GeomTemp_TopoClean
        '
        Me.CMD_GeomTemp_TopoClean.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomTemp_TopoClean.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomTemp_TopoClean.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomTemp_TopoClean.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomTemp_TopoClean.Image = My.Resources.Resources.GeomClean03_16x16
        Me.CMD_GeomTemp_TopoClean.Location = New System.Drawing.Point(142, 2)
        Me.CMD_GeomTemp_TopoClean.Name = "CMD_GeomTemp_TopoClean"
        Me.CMD_GeomTemp_TopoClean.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomTemp_TopoClean.TabIndex = 19
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomTemp_TopoClean, "erzeugt aus selektierten Elementen geschlossene Polylinien")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomTemp_TopoClean, resources.GetString("CMD_GeomTemp_TopoClean.ToolTip"))
        '
        'CMD_GeomTemp_GPoly
        '
        Me.CMD_GeomTemp_GPoly.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_GeomTemp_GPoly.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_GeomTemp_GPoly.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_GeomTemp_GPoly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_GeomTemp_GPoly.Image = My.Resources.Resources.GeomGPoly01_16x16
        Me.CMD_GeomTemp_GPoly.Location = New System.Drawing.Point(119, 2)
        Me.CMD_GeomTemp_GPoly.Name = "CMD_GeomTemp_GPoly"
        Me.CMD_GeomTemp_GPoly.Size = New System.Drawing.Size(24, 24)
        Me.CMD_GeomTemp_GPoly.TabIndex = 18
        Me.ToolTipMain.SetToolTip(Me.CMD_GeomTemp_GPoly, "erzeugt Umgrenzung auf Hilfslayer")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_GeomTemp_GPoly, resources.GetString("CMD_GeomTemp_GPoly.ToolTip"))
        '
        'CMD_LayerTemp_ObjectsErase
        '
        Me.CMD_LayerTemp_ObjectsErase.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_LayerTemp_ObjectsErase.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_LayerTemp_ObjectsErase.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_LayerTemp_ObjectsErase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_LayerTemp_ObjectsErase.Image = My.Resources.Resources.OOCLayerTemp_ObjectsErase_16x16
        Me.CMD_LayerTemp_ObjectsErase.Location = New System.Drawing.Point(72, 2)
        Me.CMD_LayerTemp_ObjectsErase.Name = "CMD_LayerTemp_ObjectsErase"
        Me.CMD_LayerTemp_ObjectsErase.Size = New System.Drawing.Size(24, 24)
        Me.CMD_LayerTemp_ObjectsErase.TabIndex = 16
        Me.ToolTipMain.SetToolTip(Me.CMD_LayerTemp_ObjectsErase, "Elemente auf Hilfslayer löschen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_LayerTemp_ObjectsErase, "Alle Geometrieelemente, die auf dem Hilfslayer liegen, werden gelöscht.")
        '
        'CMD_LayerTemp_ObjectsHighlight
        '
        Me.CMD_LayerTemp_ObjectsHighlight.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_LayerTemp_ObjectsHighlight.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_LayerTemp_ObjectsHighlight.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_LayerTemp_ObjectsHighlight.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_LayerTemp_ObjectsHighlight.Image = My.Resources.Resources.OOCLayerTemp_ObjectsHighlight_16x16
        Me.CMD_LayerTemp_ObjectsHighlight.Location = New System.Drawing.Point(49, 2)
        Me.CMD_LayerTemp_ObjectsHighlight.Name = "CMD_LayerTemp_ObjectsHighlight"
        Me.CMD_LayerTemp_ObjectsHighlight.Size = New System.Drawing.Size(24, 24)
        Me.CMD_LayerTemp_ObjectsHighlight.TabIndex = 17
        Me.ToolTipMain.SetToolTip(Me.CMD_LayerTemp_ObjectsHighlight, "Hervorheben der Elemente auf Hilfslayer")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_LayerTemp_ObjectsHighlight, resources.GetString("CMD_LayerTemp_ObjectsHighlight.ToolTip"))
        '
        'CMD_LayerTemp_MoveObjectsTo
        '
        Me.CMD_LayerTemp_MoveObjectsTo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_LayerTemp_MoveObjectsTo.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_LayerTemp_MoveObjectsTo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_LayerTemp_MoveObjectsTo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_LayerTemp_MoveObjectsTo.Image = My.Resources.Resources.OOCLayerTemp_ObjectsTo_16x16
        Me.CMD_LayerTemp_MoveObjectsTo.Location = New System.Drawing.Point(26, 2)
        Me.CMD_LayerTemp_MoveObjectsTo.Name = "CMD_LayerTemp_MoveObjectsTo"
        Me.CMD_LayerTemp_MoveObjectsTo.Size = New System.Drawing.Size(24, 24)
        Me.CMD_LayerTemp_MoveObjectsTo.TabIndex = 15
        Me.ToolTipMain.SetToolTip(Me.CMD_LayerTemp_MoveObjectsTo, "Elemente auf Hilfslayer legen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_LayerTemp_MoveObjectsTo, resources.GetString("CMD_LayerTemp_MoveObjectsTo.ToolTip"))
        '
        'CMD_LayerTemp_Set
        '
        Me.CMD_LayerTemp_Set.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_LayerTemp_Set.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_LayerTemp_Set.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_LayerTemp_Set.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_LayerTemp_Set.Image = My.Resources.Resources.OOCLayerTemp_Set_16x16
        Me.CMD_LayerTemp_Set.Location = New System.Drawing.Point(3, 2)
        Me.CMD_LayerTemp_Set.Name = "CMD_LayerTemp_Set"
        Me.CMD_LayerTemp_Set.Size = New System.Drawing.Size(24, 24)
        Me.CMD_LayerTemp_Set.TabIndex = 14
        Me.ToolTipMain.SetToolTip(Me.CMD_LayerTemp_Set, "HilfsLayer anlegen und aktiv setzen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_LayerTemp_Set, resources.GetString("CMD_LayerTemp_Set.ToolTip"))
        '
        'CHK_DrawEdit_SelectType
        '
        Me.CHK_DrawEdit_SelectType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_DrawEdit_SelectType.Appearance = System.Windows.Forms.Appearance.Button
        Me.CHK_DrawEdit_SelectType.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CHK_DrawEdit_SelectType.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CHK_DrawEdit_SelectType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_DrawEdit_SelectType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK_DrawEdit_SelectType.Location = New System.Drawing.Point(485, 99)
        Me.CHK_DrawEdit_SelectType.Margin = New System.Windows.Forms.Padding(0)
        Me.CHK_DrawEdit_SelectType.Name = "CHK_DrawEdit_SelectType"
        Me.CHK_DrawEdit_SelectType.Size = New System.Drawing.Size(78, 21)
        Me.CHK_DrawEdit_SelectType.TabIndex = 10
        Me.CHK_DrawEdit_SelectType.Text = "CAD"
        Me.CHK_DrawEdit_SelectType.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTipMain.SetToolTip(Me.CHK_DrawEdit_SelectType, "Selektionstyp (CAD oder OOC)")
        Me.ToolTipSubInfo.SetToolTip(Me.CHK_DrawEdit_SelectType, resources.GetString("CHK_DrawEdit_SelectType.ToolTip"))
        Me.CHK_DrawEdit_SelectType.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.COMB_DrawEdit_ActionType)
        Me.Panel1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Panel1.Location = New System.Drawing.Point(2, 99)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(1)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(482, 21)
        Me.Panel1.TabIndex = 9
        '
        'COMB_DrawEdit_ActionType
        '
        Me.COMB_DrawEdit_ActionType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.COMB_DrawEdit_ActionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_DrawEdit_ActionType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_DrawEdit_ActionType.FormattingEnabled = True
        Me.COMB_DrawEdit_ActionType.IntegralHeight = False
        Me.COMB_DrawEdit_ActionType.ItemHeight = 13
        Me.COMB_DrawEdit_ActionType.Items.AddRange(New Object() {"Zuweisen CAD", "Zuweisen CAD mehrfach - Layer", "Zuweisen CAD mehrfach - Zeigen", "Zuweisen OOC", "Zuweisen OOC aus ConfigInfo", "Zuweisen FDO mehrfach - Zeigen", "Teilen", "Teilen mehrfach - Layer", "Teilen mehrfach - Zeigen", "Vereinigen"})
        Me.COMB_DrawEdit_ActionType.Location = New System.Drawing.Point(0, 0)
        Me.COMB_DrawEdit_ActionType.Margin = New System.Windows.Forms.Padding(0)
        Me.COMB_DrawEdit_ActionType.MaxDropDownItems = 10
        Me.COMB_DrawEdit_ActionType.Name = "COMB_DrawEdit_ActionType"
        Me.COMB_DrawEdit_ActionType.Size = New System.Drawing.Size(480, 21)
        Me.COMB_DrawEdit_ActionType.TabIndex = 0
        Me.ToolTipSubInfo.SetToolTip(Me.COMB_DrawEdit_ActionType, "Auswählen der Drag&Drop-Funktion, die aktiviert wird, wenn aus der" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Strukturansicht ein OOC-Objekt in d" & _
                "as AutoCAD-Geometriefenster " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "'gedragt' wird.")
        Me.ToolTipMain.SetToolTip(Me.COMB_DrawEdit_ActionType, "Drag&Drop Funktionsliste")
        '
        'TSMain_PanelOnOff
        '
        Me.TSMain_PanelOnOff.AllowMerge = False
        Me.TSMain_PanelOnOff.BackColor = System.Drawing.Color.Red
        Me.TSMain_PanelOnOff.GripMargin = New System.Windows.Forms.Padding(0)
        Me.TSMain_PanelOnOff.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TSMain_PanelOnOff.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMain_PanelOnOff_Properties, Me.TSMain_PanelOnOff_History})
        Me.TSMain_PanelOnOff.Location = New System.Drawing.Point(0, 5)
        Me.TSMain_PanelOnOff.Name = "TSMain_PanelOnOff"
        Me.TSMain_PanelOnOff.Size = New System.Drawing.Size(566, 25)
        Me.TSMain_PanelOnOff.TabIndex = 6
        '
        'TSMain_PanelOnOff_Properties
        '
        Me.TSMain_PanelOnOff_Properties.Checked = True
        Me.TSMain_PanelOnOff_Properties.CheckOnClick = True
        Me.TSMain_PanelOnOff_Properties.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSMain_PanelOnOff_Properties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TSMain_PanelOnOff_Properties.Image = CType(resources.GetObject("TSMain_PanelOnOff_Properties.Image"), System.Drawing.Image)
        Me.TSMain_PanelOnOff_Properties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSMain_PanelOnOff_Properties.Name = "TSMain_PanelOnOff_Properties"
        Me.TSMain_PanelOnOff_Properties.Size = New System.Drawing.Size(85, 22)
        Me.TSMain_PanelOnOff_Properties.Text = "Eigenschaften"
        Me.TSMain_PanelOnOff_Properties.ToolTipText = "Eigenschaften zeigen/verdecken"
        '
        'TSMain_PanelOnOff_History
        '
        Me.TSMain_PanelOnOff_History.Checked = True
        Me.TSMain_PanelOnOff_History.CheckOnClick = True
        Me.TSMain_PanelOnOff_History.CheckState = System.Windows.Forms.CheckState.Checked
        Me.TSMain_PanelOnOff_History.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TSMain_PanelOnOff_History.Image = CType(resources.GetObject("TSMain_PanelOnOff_History.Image"), System.Drawing.Image)
        Me.TSMain_PanelOnOff_History.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TSMain_PanelOnOff_History.Name = "TSMain_PanelOnOff_History"
        Me.TSMain_PanelOnOff_History.Size = New System.Drawing.Size(35, 22)
        Me.TSMain_PanelOnOff_History.Text = "Hist."
        Me.TSMain_PanelOnOff_History.ToolTipText = "History zeigen/verdecken"
        '
        'PAN_DistTop
        '
        Me.PAN_DistTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DistTop.Location = New System.Drawing.Point(0, 0)
        Me.PAN_DistTop.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DistTop.Name = "PAN_DistTop"
        Me.PAN_DistTop.Size = New System.Drawing.Size(566, 5)
        Me.PAN_DistTop.TabIndex = 2
        '
        'ToolTipMain
        '
        Me.ToolTipMain.AutomaticDelay = 200
        Me.ToolTipMain.ToolTipTitle = "Funktion"
        '
        'TXT_AnnotationCreate_ScalesToShow
        '
        Me.TXT_AnnotationCreate_ScalesToShow.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_AnnotationCreate_ScalesToShow.Location = New System.Drawing.Point(78, 3)
        Me.TXT_AnnotationCreate_ScalesToShow.Name = "TXT_AnnotationCreate_ScalesToShow"
        Me.TXT_AnnotationCreate_ScalesToShow.Size = New System.Drawing.Size(200, 20)
        Me.TXT_AnnotationCreate_ScalesToShow.TabIndex = 17
        Me.ToolTipSubInfo.SetToolTip(Me.TXT_AnnotationCreate_ScalesToShow, resources.GetString("TXT_AnnotationCreate_ScalesToShow.ToolTip"))
        Me.ToolTipMain.SetToolTip(Me.TXT_AnnotationCreate_ScalesToShow, "Annotation/Punkte: Maßstab-Vorgabewert")
        '
        'CMD_DrawEdit_Annotate
        '
        Me.CMD_DrawEdit_Annotate.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_Annotate.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_Annotate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_Annotate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_Annotate.Image = My.Resources.Resources.GIS_Annotate01_16x16
        Me.CMD_DrawEdit_Annotate.Location = New System.Drawing.Point(3, 2)
        Me.CMD_DrawEdit_Annotate.Name = "CMD_DrawEdit_Annotate"
        Me.CMD_DrawEdit_Annotate.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_Annotate.TabIndex = 16
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_Annotate, "Beschriftung setzen (OOC-Annotation).")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_Annotate, resources.GetString("CMD_DrawEdit_Annotate.ToolTip"))
        '
        'CMD_OOCGeomSelectAtPoint
        '
        Me.CMD_OOCGeomSelectAtPoint.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_OOCGeomSelectAtPoint.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_OOCGeomSelectAtPoint.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OOCGeomSelectAtPoint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OOCGeomSelectAtPoint.Image = My.Resources.Resources.GeomSelAtPoint01_16x16
        Me.CMD_OOCGeomSelectAtPoint.Location = New System.Drawing.Point(307, 2)
        Me.CMD_OOCGeomSelectAtPoint.Name = "CMD_OOCGeomSelectAtPoint"
        Me.CMD_OOCGeomSelectAtPoint.Size = New System.Drawing.Size(24, 24)
        Me.CMD_OOCGeomSelectAtPoint.TabIndex = 26
        Me.ToolTipMain.SetToolTip(Me.CMD_OOCGeomSelectAtPoint, "Selektieren eines Objekts aus mehreren an der Position")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_OOCGeomSelectAtPoint, "Durch Zeigen eines Punktes erhält man eine Liste von Objekten, und kann dann ein b" & _
                "estimmtes OoC Objekt zur Bearbeitung wählen")
        '
        'CMD_DrawEdit_AnnotationsSelect
        '
        Me.CMD_DrawEdit_AnnotationsSelect.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_AnnotationsSelect.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_AnnotationsSelect.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_AnnotationsSelect.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_AnnotationsSelect.Image = CType(resources.GetObject("CMD_DrawEdit_AnnotationsSelect.Image"), System.Drawing.Image)
        Me.CMD_DrawEdit_AnnotationsSelect.Location = New System.Drawing.Point(26, 2)
        Me.CMD_DrawEdit_AnnotationsSelect.Name = "CMD_DrawEdit_AnnotationsSelect"
        Me.CMD_DrawEdit_AnnotationsSelect.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_AnnotationsSelect.TabIndex = 18
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_AnnotationsSelect, "Beschriftungen (OOC-Annotations) selektieren")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_AnnotationsSelect, "Hier können OOC-Annotations selektiert werden")
        '
        'CMD_OOCGeomInfoAtPoint
        '
        Me.CMD_OOCGeomInfoAtPoint.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_OOCGeomInfoAtPoint.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_OOCGeomInfoAtPoint.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OOCGeomInfoAtPoint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OOCGeomInfoAtPoint.Image = My.Resources.Resources.GeomInfoAtPoint01_16x16
        Me.CMD_OOCGeomInfoAtPoint.Location = New System.Drawing.Point(284, 2)
        Me.CMD_OOCGeomInfoAtPoint.Name = "CMD_OOCGeomInfoAtPoint"
        Me.CMD_OOCGeomInfoAtPoint.Size = New System.Drawing.Size(24, 24)
        Me.CMD_OOCGeomInfoAtPoint.TabIndex = 25
        Me.ToolTipMain.SetToolTip(Me.CMD_OOCGeomInfoAtPoint, "Abfrage von Themen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_OOCGeomInfoAtPoint, "ermittelt die in der Zeichnung gesamt vorhandenen Themen oder die an einem Punkt v" & _
                "orhandenen Themen")
        '
        'CMD_Exchange_DwgExport
        '
        Me.CMD_Exchange_DwgExport.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Exchange_DwgExport.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Exchange_DwgExport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Exchange_DwgExport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Exchange_DwgExport.Image = My.Resources.Resources.Exchange_DwgSave_16x16
        Me.CMD_Exchange_DwgExport.Location = New System.Drawing.Point(208, 2)
        Me.CMD_Exchange_DwgExport.Name = "CMD_Exchange_DwgExport"
        Me.CMD_Exchange_DwgExport.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Exchange_DwgExport.TabIndex = 28
        Me.ToolTipMain.SetToolTip(Me.CMD_Exchange_DwgExport, "Exportieren/Kopieren von Objekten begrenzt durch Polylinie(n)")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_Exchange_DwgExport, resources.GetString("CMD_Exchange_DwgExport.ToolTip"))
        '
        'CMD_DrawEdit_AttMove
        '
        Me.CMD_DrawEdit_AttMove.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_AttMove.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_AttMove.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_AttMove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_AttMove.Image = CType(resources.GetObject("CMD_DrawEdit_AttMove.Image"), System.Drawing.Image)
        Me.CMD_DrawEdit_AttMove.Location = New System.Drawing.Point(102, 2)
        Me.CMD_DrawEdit_AttMove.Name = "CMD_DrawEdit_AttMove"
        Me.CMD_DrawEdit_AttMove.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_AttMove.TabIndex = 27
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_AttMove, "Verschieben einer Attributsposition")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_AttMove, resources.GetString("CMD_DrawEdit_AttMove.ToolTip"))
        '
        'CMD_Exchange_ShapeExport
        '
        Me.CMD_Exchange_ShapeExport.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Exchange_ShapeExport.Enabled = False
        Me.CMD_Exchange_ShapeExport.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Exchange_ShapeExport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Exchange_ShapeExport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Exchange_ShapeExport.Image = My.Resources.Resources.Exchange_ShapeSave_16x16
        Me.CMD_Exchange_ShapeExport.Location = New System.Drawing.Point(254, 2)
        Me.CMD_Exchange_ShapeExport.Name = "CMD_Exchange_ShapeExport"
        Me.CMD_Exchange_ShapeExport.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Exchange_ShapeExport.TabIndex = 26
        Me.ToolTipMain.SetToolTip(Me.CMD_Exchange_ShapeExport, "Shape Exportieren")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_Exchange_ShapeExport, "Exportiert OOCObjekte in Shape-Files.")
        '
        'CMD_Exchange_ShapeImport
        '
        Me.CMD_Exchange_ShapeImport.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Exchange_ShapeImport.Enabled = False
        Me.CMD_Exchange_ShapeImport.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Exchange_ShapeImport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Exchange_ShapeImport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Exchange_ShapeImport.Image = My.Resources.Resources.Exchange_ShapeLoad_16x16
        Me.CMD_Exchange_ShapeImport.Location = New System.Drawing.Point(231, 2)
        Me.CMD_Exchange_ShapeImport.Name = "CMD_Exchange_ShapeImport"
        Me.CMD_Exchange_ShapeImport.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Exchange_ShapeImport.TabIndex = 25
        Me.ToolTipMain.SetToolTip(Me.CMD_Exchange_ShapeImport, "Shape Importieren")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_Exchange_ShapeImport, "Importiert Shape-Files in die aktuelle" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Zeichnung.")
        '
        'CMD_DrawEdit_OOCPlot
        '
        Me.CMD_DrawEdit_OOCPlot.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_OOCPlot.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_OOCPlot.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_OOCPlot.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_OOCPlot.Image = My.Resources.Resources.OOCPlot02_16x16
        Me.CMD_DrawEdit_OOCPlot.Location = New System.Drawing.Point(185, 2)
        Me.CMD_DrawEdit_OOCPlot.Name = "CMD_DrawEdit_OOCPlot"
        Me.CMD_DrawEdit_OOCPlot.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_OOCPlot.TabIndex = 19
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_OOCPlot, "Plot von Mappenblattausschnitten")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_OOCPlot, resources.GetString("CMD_DrawEdit_OOCPlot.ToolTip"))
        '
        'CMD_DrawEdit_DrawOrderRegen
        '
        Me.CMD_DrawEdit_DrawOrderRegen.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_DrawOrderRegen.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_DrawOrderRegen.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_DrawOrderRegen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_DrawOrderRegen.Image = My.Resources.Resources.Geom_DispRep_DrawOrder_16x16
        Me.CMD_DrawEdit_DrawOrderRegen.Location = New System.Drawing.Point(155, 2)
        Me.CMD_DrawEdit_DrawOrderRegen.Name = "CMD_DrawEdit_DrawOrderRegen"
        Me.CMD_DrawEdit_DrawOrderRegen.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_DrawOrderRegen.TabIndex = 24
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_DrawOrderRegen, "Darstellungsreihenfolge herstellen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_DrawOrderRegen, resources.GetString("CMD_DrawEdit_DrawOrderRegen.ToolTip"))
        '
        'CMD_Drawing_ShowErrMsg
        '
        Me.CMD_Drawing_ShowErrMsg.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Drawing_ShowErrMsg.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Drawing_ShowErrMsg.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Drawing_ShowErrMsg.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Drawing_ShowErrMsg.Image = My.Resources.Resources.TORTERIO_MsgErrShow
        Me.CMD_Drawing_ShowErrMsg.Location = New System.Drawing.Point(307, 2)
        Me.CMD_Drawing_ShowErrMsg.Name = "CMD_Drawing_ShowErrMsg"
        Me.CMD_Drawing_ShowErrMsg.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Drawing_ShowErrMsg.TabIndex = 13
        Me.ToolTipMain.SetToolTip(Me.CMD_Drawing_ShowErrMsg, "Meldungen ausgeben")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_Drawing_ShowErrMsg, "TORTERIO-OoC sammelt alle Meldungen in einem eigenen Message-Modul." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
                "Mit diesem Befehl kann der Dialog geöffnet werden, mit dem die bis-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "her a" & _
                "ufgetretenen Meldungen angezeigt werden.")
        '
        'CMD_Drawing_ShowIslands
        '
        Me.CMD_Drawing_ShowIslands.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Drawing_ShowIslands.BackColor = System.Drawing.Color.Red
        Me.CMD_Drawing_ShowIslands.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Drawing_ShowIslands.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Drawing_ShowIslands.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Drawing_ShowIslands.Image = My.Resources.Resources.GIS_FindIsland_16x16
        Me.CMD_Drawing_ShowIslands.Location = New System.Drawing.Point(432, 2)
        Me.CMD_Drawing_ShowIslands.Name = "CMD_Drawing_ShowIslands"
        Me.CMD_Drawing_ShowIslands.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Drawing_ShowIslands.TabIndex = 23
        Me.ToolTipMain.SetToolTip(Me.CMD_Drawing_ShowIslands, "Inselflächen und Löcher in FLWI finden/eintragen")
        Me.CMD_Drawing_ShowIslands.UseVisualStyleBackColor = False
        Me.CMD_Drawing_ShowIslands.Visible = False
        '
        'CMD_DrawEdit_Entwidmen
        '
        Me.CMD_DrawEdit_Entwidmen.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_Entwidmen.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_Entwidmen.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_Entwidmen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_Entwidmen.Image = My.Resources.Resources.GIS_Island03_16x16
        Me.CMD_DrawEdit_Entwidmen.Location = New System.Drawing.Point(79, 2)
        Me.CMD_DrawEdit_Entwidmen.Name = "CMD_DrawEdit_Entwidmen"
        Me.CMD_DrawEdit_Entwidmen.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_Entwidmen.TabIndex = 22
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_Entwidmen, "Entwidmen von OOC-Objekten")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_Entwidmen, "Eine bestehende Fläche wird zum Status 'Insel/entwidmet' geändert.")
        '
        'CMD_DrawEdit_Island
        '
        Me.CMD_DrawEdit_Island.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_Island.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_Island.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_Island.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_Island.Image = My.Resources.Resources.GIS_Island02_16x16
        Me.CMD_DrawEdit_Island.Location = New System.Drawing.Point(56, 2)
        Me.CMD_DrawEdit_Island.Name = "CMD_DrawEdit_Island"
        Me.CMD_DrawEdit_Island.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_Island.TabIndex = 21
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_Island, "Insel in Fläche erzeugen")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_Island, "Entspricht dem Befehl CAD-Zuweisen eines 'Insel/Entwidmet'-Objekts." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird eine (gesch" & _
                "lossene) Polylinie innerhalb einer OOC-Fläche gezeigt," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "diese wird zu einem entwidmeten Insel" & _
                "objekt.")
        '
        'CMD_Drawing_CAD2KernelRepair
        '
        Me.CMD_Drawing_CAD2KernelRepair.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_Drawing_CAD2KernelRepair.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_Drawing_CAD2KernelRepair.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Drawing_CAD2KernelRepair.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Drawing_CAD2KernelRepair.Image = My.Resources.Resources.Geom_CAD2KernelRepair
        Me.CMD_Drawing_CAD2KernelRepair.Location = New System.Drawing.Point(284, 2)
        Me.CMD_Drawing_CAD2KernelRepair.Name = "CMD_Drawing_CAD2KernelRepair"
        Me.CMD_Drawing_CAD2KernelRepair.Size = New System.Drawing.Size(24, 24)
        Me.CMD_Drawing_CAD2KernelRepair.TabIndex = 20
        Me.ToolTipMain.SetToolTip(Me.CMD_Drawing_CAD2KernelRepair, "Neuübergabe Geometrie an OOC-Kernel")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_Drawing_CAD2KernelRepair, "Es werden alle Elemente neu an der OOC-Kernel übergeben. Dies kann in" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Fehlerfäl" & _
                "len (oder auch nach UNDO) mit einem internen Neustart ver-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "glichen werden.")
        '
        'CMD_DrawEdit_AreaReport
        '
        Me.CMD_DrawEdit_AreaReport.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawEdit_AreaReport.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawEdit_AreaReport.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawEdit_AreaReport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawEdit_AreaReport.Image = My.Resources.Resources.OOCAreaReport02_16x16
        Me.CMD_DrawEdit_AreaReport.Location = New System.Drawing.Point(132, 2)
        Me.CMD_DrawEdit_AreaReport.Name = "CMD_DrawEdit_AreaReport"
        Me.CMD_DrawEdit_AreaReport.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawEdit_AreaReport.TabIndex = 18
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawEdit_AreaReport, "Flächenbilanz - Blöcke aktualisieren")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawEdit_AreaReport, "Es werden die Blockreferenzen gezeigt, die die Summenberechnungs-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "attribute beinhalten. Die Summe" & _
                "n werden dann in diesen Blöcken neu" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "berechnet und eingesetzt.")
        '
        'CMD_DrawingDispRep_Delete
        '
        Me.CMD_DrawingDispRep_Delete.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawingDispRep_Delete.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawingDispRep_Delete.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawingDispRep_Delete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingDispRep_Delete.Image = My.Resources.Resources.DispRep_Delete01_16x16
        Me.CMD_DrawingDispRep_Delete.Location = New System.Drawing.Point(3, 2)
        Me.CMD_DrawingDispRep_Delete.Name = "CMD_DrawingDispRep_Delete"
        Me.CMD_DrawingDispRep_Delete.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawingDispRep_Delete.TabIndex = 17
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawingDispRep_Delete, "Darstellung löschen - alle Themen (Disp-Rep. erase).")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawingDispRep_Delete, "Die gesamte Darstellung wird gelöscht, dies einerseits dem Daten-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "transport (keinere Dateigröss" & _
                "en) andererseits zur Bereinigungs-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "möglichkeit, wenn z.B. Blockdefinitionen o." & _
                "ä. geändert wurden." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        '
        'CMD_OOCGeom_Highlight
        '
        Me.CMD_OOCGeom_Highlight.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_OOCGeom_Highlight.BackColor = System.Drawing.Color.Red
        Me.CMD_OOCGeom_Highlight.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_OOCGeom_Highlight.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OOCGeom_Highlight.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OOCGeom_Highlight.Image = My.Resources.Resources.OOCGeom_Highlight02_16x16
        Me.CMD_OOCGeom_Highlight.Location = New System.Drawing.Point(402, 2)
        Me.CMD_OOCGeom_Highlight.Name = "CMD_OOCGeom_Highlight"
        Me.CMD_OOCGeom_Highlight.Size = New System.Drawing.Size(24, 24)
        Me.CMD_OOCGeom_Highlight.TabIndex = 16
        Me.ToolTipMain.SetToolTip(Me.CMD_OOCGeom_Highlight, "OOC-Geometrie wird hervorgehoben (highlight).")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_OOCGeom_Highlight, resources.GetString("CMD_OOCGeom_Highlight.ToolTip"))
        Me.CMD_OOCGeom_Highlight.UseVisualStyleBackColor = False
        Me.CMD_OOCGeom_Highlight.Visible = False
        '
        'CMD_DrawingDispRep_Create
        '
        Me.CMD_DrawingDispRep_Create.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawingDispRep_Create.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DrawingDispRep_Create.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawingDispRep_Create.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingDispRep_Create.Image = My.Resources.Resources.DispRep_Regen01_16x16
        Me.CMD_DrawingDispRep_Create.Location = New System.Drawing.Point(26, 2)
        Me.CMD_DrawingDispRep_Create.Name = "CMD_DrawingDispRep_Create"
        Me.CMD_DrawingDispRep_Create.Size = New System.Drawing.Size(24, 24)
        Me.CMD_DrawingDispRep_Create.TabIndex = 12
        Me.ToolTipMain.SetToolTip(Me.CMD_DrawingDispRep_Create, "Darstellung regenerieren, alle Themen (DispRep-Regen).")
        Me.ToolTipSubInfo.SetToolTip(Me.CMD_DrawingDispRep_Create, resources.GetString("CMD_DrawingDispRep_Create.ToolTip"))
        '
        'PANMain_AcadTools
        '
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Exchange_DwgExport)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_AttMove)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Exchange_ShapeExport)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Exchange_ShapeImport)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_OOCPlot)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_DrawOrderRegen)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Drawing_ShowErrMsg)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Drawing_ShowIslands)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_Entwidmen)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_Island)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_Drawing_CAD2KernelRepair)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawEdit_AreaReport)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawingDispRep_Delete)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_OOCGeom_Highlight)
        Me.PANMain_AcadTools.Controls.Add(Me.CMD_DrawingDispRep_Create)
        Me.PANMain_AcadTools.Dock = System.Windows.Forms.DockStyle.Top
        Me.PANMain_AcadTools.Location = New System.Drawing.Point(0, 18)
        Me.PANMain_AcadTools.Name = "PANMain_AcadTools"
        Me.PANMain_AcadTools.Size = New System.Drawing.Size(564, 26)
        Me.PANMain_AcadTools.TabIndex = 7
        '
        'Label01
        '
        Me.Label01.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label01.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label01.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label01.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label01.Location = New System.Drawing.Point(0, 0)
        Me.Label01.Margin = New System.Windows.Forms.Padding(0)
        Me.Label01.Name = "Label01"
        Me.Label01.Size = New System.Drawing.Size(564, 18)
        Me.Label01.TabIndex = 8
        Me.Label01.Text = "TORTERIO OoC 2: Zeichnen / Bearbeiten"
        '
        'PAN_MainIcons
        '
        Me.PAN_MainIcons.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_MainIcons.Controls.Add(Me.L_ConfigFileName)
        Me.PAN_MainIcons.Controls.Add(Me.CHK_DrawEdit_SelectType)
        Me.PAN_MainIcons.Controls.Add(Me.PAN_HilfsLayer)
        Me.PAN_MainIcons.Controls.Add(Me.Panel1)
        Me.PAN_MainIcons.Controls.Add(Me.PAN_AnnotationCreate)
        Me.PAN_MainIcons.Controls.Add(Me.PANMain_AcadTools)
        Me.PAN_MainIcons.Controls.Add(Me.Label01)
        Me.PAN_MainIcons.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_MainIcons.Location = New System.Drawing.Point(0, 30)
        Me.PAN_MainIcons.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_MainIcons.Name = "PAN_MainIcons"
        Me.PAN_MainIcons.Size = New System.Drawing.Size(566, 125)
        Me.PAN_MainIcons.TabIndex = 9
        '
        'L_ConfigFileName
        '
        Me.L_ConfigFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.L_ConfigFileName.BackColor = System.Drawing.SystemColors.ButtonShadow
        Me.L_ConfigFileName.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.L_ConfigFileName.Location = New System.Drawing.Point(188, 2)
        Me.L_ConfigFileName.Name = "L_ConfigFileName"
        Me.L_ConfigFileName.Size = New System.Drawing.Size(374, 14)
        Me.L_ConfigFileName.TabIndex = 12
        Me.L_ConfigFileName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'PAN_AnnotationCreate
        '
        Me.PAN_AnnotationCreate.Controls.Add(Me.CMD_DrawEdit_Annotate)
        Me.PAN_AnnotationCreate.Controls.Add(Me.CMD_OOCGeomSelectAtPoint)
        Me.PAN_AnnotationCreate.Controls.Add(Me.CMD_DrawEdit_AnnotationsSelect)
        Me.PAN_AnnotationCreate.Controls.Add(Me.CMD_OOCGeomInfoAtPoint)
        Me.PAN_AnnotationCreate.Controls.Add(Me.TXT_AnnotationCreate_ScalesToShow)
        Me.PAN_AnnotationCreate.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_AnnotationCreate.Location = New System.Drawing.Point(0, 44)
        Me.PAN_AnnotationCreate.Name = "PAN_AnnotationCreate"
        Me.PAN_AnnotationCreate.Size = New System.Drawing.Size(564, 26)
        Me.PAN_AnnotationCreate.TabIndex = 11
        '
        'MenPop_OOCObjectTree
        '
        Me.MenPop_OOCObjectTree.AllowMerge = False
        Me.MenPop_OOCObjectTree.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_HighLightOOCBasisGeom, Me.MenPop_GeomGrip, Me.MenPop_DissolveOOCBasisGeom, Me.MenPop_DispRepErase, Me.MenPop_DispRepRegen, Me.MenPop_ShowIslands})
        Me.MenPop_OOCObjectTree.Name = "MenPop_OOCObjectTree"
        Me.MenPop_OOCObjectTree.Size = New System.Drawing.Size(179, 136)
        '
        'MenPop_HighLightOOCBasisGeom
        '
        Me.MenPop_HighLightOOCBasisGeom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_HighLightOOCBasisGeom_byType, Me.MenPop_HighLightOOCBasisGeom_ByTheme, Me.MenPop_HighLightOOCBasisGeom_All})
        Me.MenPop_HighLightOOCBasisGeom.Image = My.Resources.Resources.OOCGeom_Highlight02_16x16
        Me.MenPop_HighLightOOCBasisGeom.Name = "MenPop_HighLightOOCBasisGeom"
        Me.MenPop_HighLightOOCBasisGeom.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_HighLightOOCBasisGeom.Text = "Hervorheben"
        Me.MenPop_HighLightOOCBasisGeom.ToolTipText = "OOC-Basiselemente durch AutoCAD-HighLight hervorheben"
        '
        'MenPop_HighLightOOCBasisGeom_byType
        '
        Me.MenPop_HighLightOOCBasisGeom_byType.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.MenPop_HighLightOOCBasisGeom_byType.Name = "MenPop_HighLightOOCBasisGeom_byType"
        Me.MenPop_HighLightOOCBasisGeom_byType.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_HighLightOOCBasisGeom_byType.Text = "nach Typ"
        Me.MenPop_HighLightOOCBasisGeom_byType.ToolTipText = "HighLight aller OOCBasisElemente dieses Typs"
        '
        'MenPop_HighLightOOCBasisGeom_ByTheme
        '
        Me.MenPop_HighLightOOCBasisGeom_ByTheme.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.MenPop_HighLightOOCBasisGeom_ByTheme.Name = "MenPop_HighLightOOCBasisGeom_ByTheme"
        Me.MenPop_HighLightOOCBasisGeom_ByTheme.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_HighLightOOCBasisGeom_ByTheme.Text = "nach Thema"
        Me.MenPop_HighLightOOCBasisGeom_ByTheme.ToolTipText = "OOC-BasisElemente des gleichen Themas wie markiertes Element werden durch HighLig" & _
    "ht hervorgehoben"
        '
        'MenPop_HighLightOOCBasisGeom_All
        '
        Me.MenPop_HighLightOOCBasisGeom_All.Name = "MenPop_HighLightOOCBasisGeom_All"
        Me.MenPop_HighLightOOCBasisGeom_All.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_HighLightOOCBasisGeom_All.Text = "Alle"
        Me.MenPop_HighLightOOCBasisGeom_All.ToolTipText = "Highlight aller OOCBasisElemente"
        '
        'MenPop_GeomGrip
        '
        Me.MenPop_GeomGrip.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_GeomGrip_byType, Me.MenPop_GeomGrip_byTypeFiltered, Me.MenPop_GeomGrip_byTypeAndArea, Me.MenPop_GeomGrip_byTheme, Me.MenPop_GeomGrip_byThemeAndArea, Me.MenPop_GeomGrip_Filtered, Me.MenPop_GeomGrip_All})
        Me.MenPop_GeomGrip.Image = My.Resources.Resources.OOCGeom_Grip_16x16
        Me.MenPop_GeomGrip.Name = "MenPop_GeomGrip"
        Me.MenPop_GeomGrip.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_GeomGrip.Text = "Selektieren"
        Me.MenPop_GeomGrip.ToolTipText = "OOC_Geometrieelemente werden gegript"
        '
        'MenPop_GeomGrip_byType
        '
        Me.MenPop_GeomGrip_byType.Name = "MenPop_GeomGrip_byType"
        Me.MenPop_GeomGrip_byType.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_byType.Text = "nach Typ"
        Me.MenPop_GeomGrip_byType.ToolTipText = "Select/Grip aller OOCBasisElemente dieses Typs"
        '
        'MenPop_GeomGrip_byTypeFiltered
        '
        Me.MenPop_GeomGrip_byTypeFiltered.Name = "MenPop_GeomGrip_byTypeFiltered"
        Me.MenPop_GeomGrip_byTypeFiltered.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_byTypeFiltered.Text = "nach Typ mit erweitertem Filter"
        Me.MenPop_GeomGrip_byTypeFiltered.ToolTipText = "Select/Grip aller OOCBasisElemente dieses Typs mit zusätzlichem Filter nach OOC-At" & _
    "tributswerten"
        '
        'MenPop_GeomGrip_byTypeAndArea
        '
        Me.MenPop_GeomGrip_byTypeAndArea.Name = "MenPop_GeomGrip_byTypeAndArea"
        Me.MenPop_GeomGrip_byTypeAndArea.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_byTypeAndArea.Text = "nach Typ und Fläche"
        Me.MenPop_GeomGrip_byTypeAndArea.ToolTipText = "Select/Grip aller OOCBasisElemente dieses Typs mit Flächenfilter"
        '
        'MenPop_GeomGrip_byTheme
        '
        Me.MenPop_GeomGrip_byTheme.Name = "MenPop_GeomGrip_byTheme"
        Me.MenPop_GeomGrip_byTheme.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_byTheme.Text = "nach Thema"
        Me.MenPop_GeomGrip_byTheme.ToolTipText = "Select/Grip aller OOCBasisElemente dieses Themas"
        '
        'MenPop_GeomGrip_byThemeAndArea
        '
        Me.MenPop_GeomGrip_byThemeAndArea.Name = "MenPop_GeomGrip_byThemeAndArea"
        Me.MenPop_GeomGrip_byThemeAndArea.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_byThemeAndArea.Text = "nach Thema und Fläche"
        Me.MenPop_GeomGrip_byThemeAndArea.ToolTipText = "Select/Grip aller OOCBasisElemente dieses Themas mit Flächenfilter"
        '
        'MenPop_GeomGrip_Filtered
        '
        Me.MenPop_GeomGrip_Filtered.Name = "MenPop_GeomGrip_Filtered"
        Me.MenPop_GeomGrip_Filtered.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_Filtered.Text = "nach erweitertem Filter"
        '
        'MenPop_GeomGrip_All
        '
        Me.MenPop_GeomGrip_All.Name = "MenPop_GeomGrip_All"
        Me.MenPop_GeomGrip_All.Size = New System.Drawing.Size(237, 22)
        Me.MenPop_GeomGrip_All.Text = "Alle"
        Me.MenPop_GeomGrip_All.ToolTipText = "Select/Grip aller OOCBasisElemente"
        '
        'MenPop_DissolveOOCBasisGeom
        '
        Me.MenPop_DissolveOOCBasisGeom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_Dissolve_byTheme, Me.MenPop_Dissolve_All})
        Me.MenPop_DissolveOOCBasisGeom.Image = My.Resources.Resources.OOCGeom_Dissolve_16x16
        Me.MenPop_DissolveOOCBasisGeom.Name = "MenPop_DissolveOOCBasisGeom"
        Me.MenPop_DissolveOOCBasisGeom.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_DissolveOOCBasisGeom.Text = "Grenzen auflösen"
        Me.MenPop_DissolveOOCBasisGeom.ToolTipText = "Grenzen der Flächen bei gleicher Attributierung auflösen (Dissolve)"
        '
        'MenPop_Dissolve_byTheme
        '
        Me.MenPop_Dissolve_byTheme.Name = "MenPop_Dissolve_byTheme"
        Me.MenPop_Dissolve_byTheme.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_Dissolve_byTheme.Text = "nach Thema"
        Me.MenPop_Dissolve_byTheme.ToolTipText = "Grenzen auflösen aller OOC-Basiselemente des gleichen Themas wie dieses Element"
        '
        'MenPop_Dissolve_All
        '
        Me.MenPop_Dissolve_All.Name = "MenPop_Dissolve_All"
        Me.MenPop_Dissolve_All.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_Dissolve_All.Text = "Alle"
        Me.MenPop_Dissolve_All.ToolTipText = "Grenzen auflösen aller OOC-Basiselemente aller Themen"
        '
        'MenPop_DispRepErase
        '
        Me.MenPop_DispRepErase.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_DispRepErase_byType, Me.MenPop_DispRepErase_byTheme, Me.MenPop_DispRepErase_all})
        Me.MenPop_DispRepErase.Image = My.Resources.Resources.DispRep_Delete01_16x16
        Me.MenPop_DispRepErase.Name = "MenPop_DispRepErase"
        Me.MenPop_DispRepErase.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_DispRepErase.Text = "Darstellung löschen"
        Me.MenPop_DispRepErase.ToolTipText = "Darstellung (DisplayReprasentation) löschen"
        '
        'MenPop_DispRepErase_byType
        '
        Me.MenPop_DispRepErase_byType.Name = "MenPop_DispRepErase_byType"
        Me.MenPop_DispRepErase_byType.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepErase_byType.Text = "nach Typ"
        Me.MenPop_DispRepErase_byType.ToolTipText = "löscht die Darstellung aller Elemente des gleichen Typs wie aktuell selektierter"
        '
        'MenPop_DispRepErase_byTheme
        '
        Me.MenPop_DispRepErase_byTheme.Name = "MenPop_DispRepErase_byTheme"
        Me.MenPop_DispRepErase_byTheme.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepErase_byTheme.Text = "nach Thema"
        Me.MenPop_DispRepErase_byTheme.ToolTipText = "löscht die Darstellung aller Elemente des gleichen Themas wie aktuell selektierter" & _
    ""
        '
        'MenPop_DispRepErase_all
        '
        Me.MenPop_DispRepErase_all.Name = "MenPop_DispRepErase_all"
        Me.MenPop_DispRepErase_all.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepErase_all.Text = "Alle"
        Me.MenPop_DispRepErase_all.ToolTipText = "löscht die gesamte Darstellung"
        '
        'MenPop_DispRepRegen
        '
        Me.MenPop_DispRepRegen.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenPop_DispRepRegen_byType, Me.MenPop_DispRepRegen_byTheme, Me.MenPop_DispRepRegen_all})
        Me.MenPop_DispRepRegen.Image = My.Resources.Resources.DispRep_Regen01_16x16
        Me.MenPop_DispRepRegen.Name = "MenPop_DispRepRegen"
        Me.MenPop_DispRepRegen.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_DispRepRegen.Text = "Darstellung regen."
        Me.MenPop_DispRepRegen.ToolTipText = "Darstellung (DisplayReprasentation) neu generieren"
        '
        'MenPop_DispRepRegen_byType
        '
        Me.MenPop_DispRepRegen_byType.Name = "MenPop_DispRepRegen_byType"
        Me.MenPop_DispRepRegen_byType.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepRegen_byType.Text = "nach Typ"
        Me.MenPop_DispRepRegen_byType.ToolTipText = "regeneriert die Darstellung aller Elemente des gleichen Typs wie aktuell selektier" & _
    "ter"
        '
        'MenPop_DispRepRegen_byTheme
        '
        Me.MenPop_DispRepRegen_byTheme.Name = "MenPop_DispRepRegen_byTheme"
        Me.MenPop_DispRepRegen_byTheme.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepRegen_byTheme.Text = "nach Thema"
        Me.MenPop_DispRepRegen_byTheme.ToolTipText = "regeneriert die Darstellung aller Elemente des gleichen Themas wie aktuell selekti" & _
    "erter"
        '
        'MenPop_DispRepRegen_all
        '
        Me.MenPop_DispRepRegen_all.Name = "MenPop_DispRepRegen_all"
        Me.MenPop_DispRepRegen_all.Size = New System.Drawing.Size(139, 22)
        Me.MenPop_DispRepRegen_all.Text = "Alle"
        Me.MenPop_DispRepRegen_all.ToolTipText = "regeneriert die gesamte Darstellung"
        '
        'MenPop_ShowIslands
        '
        Me.MenPop_ShowIslands.Image = My.Resources.Resources.GIS_FindIsland_16x16
        Me.MenPop_ShowIslands.Name = "MenPop_ShowIslands"
        Me.MenPop_ShowIslands.Size = New System.Drawing.Size(178, 22)
        Me.MenPop_ShowIslands.Text = "Flächen prüfen"
        Me.MenPop_ShowIslands.ToolTipText = "Flächen prüfen auf Löcher/Überschneidungen"
        '
        'ToolTipSubInfo
        '
        Me.ToolTipSubInfo.AutomaticDelay = 2000
        Me.ToolTipSubInfo.AutoPopDelay = 20000
        Me.ToolTipSubInfo.InitialDelay = 2000
        Me.ToolTipSubInfo.ReshowDelay = 2000
        Me.ToolTipSubInfo.ToolTipTitle = "Beschreibung"
        '
        'Panel_RandUnten
        '
        Me.Panel_RandUnten.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_RandUnten.Location = New System.Drawing.Point(0, 796)
        Me.Panel_RandUnten.Name = "Panel_RandUnten"
        Me.Panel_RandUnten.Size = New System.Drawing.Size(566, 5)
        Me.Panel_RandUnten.TabIndex = 10
        '
        'UC_OOCMainUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.PAN_Main)
        Me.Controls.Add(Me.Panel_RandUnten)
        Me.Controls.Add(Me.PAN_MainIcons)
        Me.Controls.Add(Me.TSMain_PanelOnOff)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UC_OOCMainUI"
        Me.Size = New System.Drawing.Size(566, 801)
        Me.PAN_Main.ResumeLayout(False)
        Me.PAN_TreeAndHistory.ResumeLayout(False)
        Me.PAN_Search.ResumeLayout(False)
        Me.PAN_Search.PerformLayout()
        Me.PAN_SelectedObjects.ResumeLayout(False)
        Me.PAN_HilfsLayer.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.TSMain_PanelOnOff.ResumeLayout(False)
        Me.TSMain_PanelOnOff.PerformLayout()
        Me.PANMain_AcadTools.ResumeLayout(False)
        Me.PAN_MainIcons.ResumeLayout(False)
        Me.PAN_AnnotationCreate.ResumeLayout(False)
        Me.PAN_AnnotationCreate.PerformLayout()
        Me.MenPop_OOCObjectTree.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class

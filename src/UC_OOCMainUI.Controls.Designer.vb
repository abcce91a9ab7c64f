Imports System.Windows.Forms

Partial Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents PAN_Main As System.Windows.Forms.Panel
    Friend WithEvents PAN_TreeAndHistory As System.Windows.Forms.Panel
    Friend WithEvents TREE_OOCObjectStructure As System.Windows.Forms.TreeView
    Friend WithEvents SPLIT_PropertiesAndHistory As System.Windows.Forms.Splitter
    Friend WithEvents LST_History As System.Windows.Forms.ListBox
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents SPLIT_TreeAndProperties As System.Windows.Forms.Splitter
    Friend WithEvents TSMain_PanelOnOff As System.Windows.Forms.ToolStrip
    Friend WithEvents TSMain_PanelOnOff_History As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSMain_PanelOnOff_Properties As System.Windows.Forms.ToolStripButton
    Friend WithEvents PAN_SelectedObjects As System.Windows.Forms.Panel
    Friend WithEvents ToolTipMain As System.Windows.Forms.ToolTip
    Friend WithEvents UC_OOCAttributes As TORTERIO.OOC.UC_OOCAttributes
    Friend WithEvents PANMain_AcadTools As System.Windows.Forms.Panel
    Friend WithEvents IMGLST_MainTree As System.Windows.Forms.ImageList
    Friend WithEvents CMD_DrawingDispRep_Create As System.Windows.Forms.Button
    Friend WithEvents CMD_Drawing_ShowErrMsg As System.Windows.Forms.Button
    Friend WithEvents PAN_HilfsLayer As System.Windows.Forms.Panel
    Friend WithEvents CMD_LayerTemp_Set As System.Windows.Forms.Button
    Friend WithEvents CMD_LayerTemp_MoveObjectsTo As System.Windows.Forms.Button
    Friend WithEvents CMD_LayerTemp_ObjectsErase As System.Windows.Forms.Button
    Friend WithEvents CMD_LayerTemp_ObjectsHighlight As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents COMB_DrawEdit_ActionType As System.Windows.Forms.ComboBox
    Friend WithEvents CMD_GeomTemp_GPoly As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomTemp_TopoClean As System.Windows.Forms.Button
    Friend WithEvents Label01 As System.Windows.Forms.Label
    Friend WithEvents CHK_DrawEdit_SelectType As System.Windows.Forms.CheckBox
    Friend WithEvents PAN_MainIcons As System.Windows.Forms.Panel
    Friend WithEvents CMD_OOCGeom_Highlight As System.Windows.Forms.Button
    Friend WithEvents MenPop_OOCObjectTree As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MenPop_HighLightOOCBasisGeom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DissolveOOCBasisGeom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_HighLightOOCBasisGeom_byType As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_HighLightOOCBasisGeom_ByTheme As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_Dissolve_byTheme As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_HighLightOOCBasisGeom_All As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_Dissolve_All As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMD_DrawingDispRep_Delete As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomTemp_FollowLine As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomTemp_CenterLine As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_AreaReport As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomEdit_PLineVertexAdd As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomEdit_PLineBreak As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_OOCPlot As System.Windows.Forms.Button
    Friend WithEvents MenPop_DispRepErase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepErase_byType As System.Windows.Forms.ToolStripMenuItem
End Class

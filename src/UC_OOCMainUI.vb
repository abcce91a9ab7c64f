#Region "Head"
'=============================================================================================
'User control for the actual OOC plug in (acad context). The tree and property user control (UC_OOCAttributes) are inserted into this one.
'=============================================================================================

#Region "Description"
'---------------------------------------------------------------------------------------------
'Features:

'   Common variables:
'       pConfigFileName - name incl path of the ooc config file to use
'-----------------------------------------------------------------------------------------
#End Region

#Region "Imports"
'---------------------------------------------------------------------------------------------
Imports TORTERIO.OOC.OOCConfig.OOCConfigData
'---------------------------------------------------------------------------------------------
#End Region

#End Region

#Region "Class definitions"
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds the fields of a WinForms user control split across partial class parts: popup menu
    ''' items, command buttons, a search panel, an annotation panel, a tooltip and a few private
    ''' state fields. Each control field is declared WithEvents, so event handlers in another part
    ''' of the class can bind to it with Handles clauses. No control is created in these lines, so
    ''' each field stays Nothing until it is assigned. OOCObject resolves through the imported
    ''' OOCConfigData namespace.
    ''' </summary>
    Friend WithEvents MenPop_DispRepErase_byTheme As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepErase_all As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepRegen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepRegen_byType As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepRegen_byTheme As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_DispRepRegen_all As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMD_Drawing_CAD2KernelRepair As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_Island As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_Entwidmen As System.Windows.Forms.Button
    Friend WithEvents CMD_Drawing_ShowIslands As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_DrawOrderRegen As System.Windows.Forms.Button
    Friend WithEvents CMD_GeomEdit_PLineReorder As System.Windows.Forms.Button
    Friend WithEvents MenPop_GeomGrip As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_GeomGrip_byType As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_GeomGrip_byTypeFiltered As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_GeomGrip_byTheme As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_GeomGrip_All As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_ShowIslands As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A single ToolTip component can carry the hint text for many controls, with one text per
    ''' control it is given.
    ''' </summary>
    Friend WithEvents ToolTipSubInfo As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' The search controls belong together: the text box takes the search string and the check box
    ''' switches the search on or off for node descriptions.
    ''' </summary>
    Friend WithEvents PAN_Search As Windows.Forms.Panel
    Friend WithEvents TXT_SearchStr As Windows.Forms.TextBox
    Friend WithEvents CHK_SearchInNodeDescription As Windows.Forms.CheckBox
    Friend WithEvents L_Search As Windows.Forms.Label
    Friend WithEvents CMD_Exchange_ShapeImport As Windows.Forms.Button
    Friend WithEvents CMD_Exchange_ShapeExport As Windows.Forms.Button
    Friend WithEvents CMD_OOCGeomInfoAtPoint As Windows.Forms.Button
    Friend WithEvents MenPop_GeomGrip_byTypeAndArea As Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenPop_GeomGrip_byThemeAndArea As Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' The annotation panel groups the annotate button and a free text box for scales; the code
    ''' here does not parse or check that text.
    ''' </summary>
    Friend WithEvents PAN_AnnotationCreate As Windows.Forms.Panel
    Friend WithEvents CMD_DrawEdit_Annotate As Windows.Forms.Button
    Friend WithEvents TXT_AnnotationCreate_ScalesToShow As Windows.Forms.TextBox
    Friend WithEvents CMD_DrawEdit_AnnotationsSelect As Windows.Forms.Button
    Friend WithEvents CMD_DrawEdit_AttMove As Windows.Forms.Button
    Friend WithEvents L_ConfigFileName As Windows.Forms.Label
    Friend WithEvents CMD_Exchange_DwgExport As Windows.Forms.Button
    Friend WithEvents MenPop_GeomGrip_Filtered As Windows.Forms.ToolStripMenuItem
    Friend WithEvents CMD_OOCGeomSelectAtPoint As Windows.Forms.Button
    Friend WithEvents CMD_GeomTemp_BufferCreate As Windows.Forms.Button
    Friend WithEvents Panel_RandUnten As Windows.Forms.Panel

#Region "Local types and constants"
#End Region

#Region "Local class variables"
    ''' <summary>
    ''' Every member of the class shares this connection object, and it stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Private pKernelConnDoc As OOCAcad.OOCKernelConnDoc

#End Region


#Region "User defined contextmenu"
    ''' <summary>
    ''' A Const with no As clause takes its type from the literal, so this is an Integer fixed at
    ''' compile time.
    ''' </summary>
    Const SetNodeHandling = 1
    Private tDragNodeObject As OOCObject
    ''' <summary>
    ''' Color is a structure, so these two fields start as Color.Empty rather than Nothing.
    ''' </summary>
    Private pSearchResBackColor As System.Drawing.Color
    Private pNodeDefBackColor As System.Drawing.Color
    ''' <summary>
    ''' This TreeNode reference starts as Nothing until a value is stored in it.
    ''' </summary>
    Private pSearchFirstNode As TreeNode


#End Region
End Class
#End Region

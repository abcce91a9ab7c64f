Partial Public Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

    Private pPalSet As Autodesk.AutoCAD.Windows.PaletteSet

    ''' <summary>
    ''' Kernel connection of the active drawing, set by OOCKernelConnApp.UpdateDrawingProperties.
    ''' </summary>
    Public Property OOCKernelConnDoc As OOCAcad.OOCKernelConnDoc
        Get
            Return pKernelConnDoc
        End Get
        Set(value As OOCAcad.OOCKernelConnDoc)
            pKernelConnDoc = value
        End Set
    End Property

    ''' <summary>
    ''' True when selections are taken as OOC objects ("OOC"), False for plain CAD entities ("CAD").
    ''' </summary>
    Public Property SelectAsGIS As Boolean
        Get
            Return CHK_DrawEdit_SelectType.Checked
        End Get
        Set(value As Boolean)
            CHK_DrawEdit_SelectType.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the palette set focused while the action-type list is dropped down, so the palette set
    ''' does not hand the focus back to the drawing and close the list.
    ''' </summary>
    Public Sub setOwnCombos(ByRef PalSet As Autodesk.AutoCAD.Windows.PaletteSet)
        pPalSet = PalSet
        AddHandler COMB_DrawEdit_ActionType.DropDown, Sub() pPalSet.KeepFocus = True
        AddHandler COMB_DrawEdit_ActionType.DropDownClosed, Sub() pPalSet.KeepFocus = False
    End Sub

    ''' <summary>
    ''' Releases the kernel connection and disposes the control. The control must not be used afterwards.
    ''' </summary>
    Public Sub myFinalize()
        pKernelConnDoc = Nothing
        pPalSet = Nothing
        MyBase.Dispose()
    End Sub

    Private Sub UC_OOCMainUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PANSearch_Initialize()
        pConfigFileName = My.Settings.OOCConfigDatabaseName.Replace("<TORTERIOAcadAppsPath>", My.Settings.TORTERIOAcadAppsPath)
        L_ConfigFileName.Text = pConfigFileName.Substring(pConfigFileName.LastIndexOfAny({"\"c, "/"c}) + 1)
        ToolTipMain.SetToolTip(L_ConfigFileName, pConfigFileName)
        If COMB_DrawEdit_ActionType.Items.Count > 0 Then COMB_DrawEdit_ActionType.SelectedIndex = 0
        TXT_AnnotationCreate_ScalesToShow.Text = My.Settings.OOCScalesToShowDefault
        ShowToolTip = My.Settings.ShowToolTips
    End Sub

End Class

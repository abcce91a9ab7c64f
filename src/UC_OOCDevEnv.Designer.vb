<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UC_OOCDevEnv
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_OOCDevEnv))
        Me.PAN_DistTop = New System.Windows.Forms.Panel()
        Me.CMD_Kernel_OpenForm = New System.Windows.Forms.Button()
        Me.PAN_Main = New System.Windows.Forms.Panel()
        Me.CMD_MehrgeschossigLayoutsCreate = New System.Windows.Forms.Button()
        Me.CMD_MehrgeschossigObjectsToZ = New System.Windows.Forms.Button()
        Me.PAN_AppInfo = New System.Windows.Forms.Panel()
        Me.TXT_DevEnvInfo = New System.Windows.Forms.TextBox()
        Me.TXT_DevEnv_AppVersion = New System.Windows.Forms.TextBox()
        Me.TXT_DevEnv_AppName = New System.Windows.Forms.TextBox()
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex = New System.Windows.Forms.Button()
        Me.CMD_CopyAttBetweenThemes = New System.Windows.Forms.Button()
        Me.CMD_BlockVisibility = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CMD_ExportPrim = New System.Windows.Forms.Button()
        Me.TXT_ExportScaleFilter = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CMD_ImportPrim = New System.Windows.Forms.Button()
        Me.CMD_OOCExChange = New System.Windows.Forms.Button()
        Me.TXT_TextUbernahmeProzent = New System.Windows.Forms.TextBox()
        Me.CMD_AutoAssignByHandleToADO = New System.Windows.Forms.Button()
        Me.CMD_AutoAssignByCAO = New System.Windows.Forms.Button()
        Me.CMD_TestCaoLink = New System.Windows.Forms.Button()
        Me.CMD_CreateAnnoWin = New System.Windows.Forms.Button()
        Me.CHK_Kernel_DebugDrawEnable = New System.Windows.Forms.CheckBox()
        Me.ToolTipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.CMD_CreateLegendTextBesideAnnotation = New System.Windows.Forms.Button()
        Me.CMD_CreateIndexList = New System.Windows.Forms.Button()
        Me.PAN_Main.SuspendLayout()
        Me.PAN_AppInfo.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_DistTop
        '
        Me.PAN_DistTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DistTop.Location = New System.Drawing.Point(0, 0)
        Me.PAN_DistTop.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DistTop.Name = "PAN_DistTop"
        Me.PAN_DistTop.Size = New System.Drawing.Size(340, 5)
        Me.PAN_DistTop.TabIndex = 3
        '
        'CMD_Kernel_OpenForm
        '
        Me.CMD_Kernel_OpenForm.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_Kernel_OpenForm.Location = New System.Drawing.Point(0, 363)
        Me.CMD_Kernel_OpenForm.Name = "CMD_Kernel_OpenForm"
        Me.CMD_Kernel_OpenForm.Size = New System.Drawing.Size(340, 22)
        Me.CMD_Kernel_OpenForm.TabIndex = 4
        Me.CMD_Kernel_OpenForm.Text = "Open OOCKernel-Form"
        '
        'PAN_Main
        '
        Me.PAN_Main.Controls.Add(Me.CMD_MehrgeschossigLayoutsCreate)
        Me.PAN_Main.Controls.Add(Me.CMD_MehrgeschossigObjectsToZ)
        Me.PAN_Main.Controls.Add(Me.PAN_AppInfo)
        Me.PAN_Main.Controls.Add(Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex)
        Me.PAN_Main.Controls.Add(Me.CMD_CopyAttBetweenThemes)
        Me.PAN_Main.Controls.Add(Me.CMD_BlockVisibility)
        Me.PAN_Main.Controls.Add(Me.CMD_Kernel_OpenForm)
        Me.PAN_Main.Controls.Add(Me.Panel1)
        Me.PAN_Main.Controls.Add(Me.CMD_ImportPrim)
        Me.PAN_Main.Controls.Add(Me.CMD_OOCExChange)
        Me.PAN_Main.Controls.Add(Me.TXT_TextUbernahmeProzent)
        Me.PAN_Main.Controls.Add(Me.CMD_AutoAssignByHandleToADO)
        Me.PAN_Main.Controls.Add(Me.CMD_AutoAssignByCAO)
        Me.PAN_Main.Controls.Add(Me.CMD_TestCaoLink)
        Me.PAN_Main.Controls.Add(Me.CMD_CreateAnnoWin)
        Me.PAN_Main.Controls.Add(Me.CMD_CreateLegendTextBesideAnnotation)
        Me.PAN_Main.Controls.Add(Me.CMD_CreateIndexList)
        Me.PAN_Main.Controls.Add(Me.CHK_Kernel_DebugDrawEnable)
        Me.PAN_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_Main.Location = New System.Drawing.Point(0, 5)
        Me.PAN_Main.Name = "PAN_Main"
        Me.PAN_Main.Size = New System.Drawing.Size(340, 623)
        Me.PAN_Main.TabIndex = 5
        '
        'CMD_MehrgeschossigLayoutsCreate
        '
        Me.CMD_MehrgeschossigLayoutsCreate.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_MehrgeschossigLayoutsCreate.Location = New System.Drawing.Point(0, 253)
        Me.CMD_MehrgeschossigLayoutsCreate.Name = "CMD_MehrgeschossigLayoutsCreate"
        Me.CMD_MehrgeschossigLayoutsCreate.Size = New System.Drawing.Size(340, 22)
        Me.CMD_MehrgeschossigLayoutsCreate.TabIndex = 26
        Me.CMD_MehrgeschossigLayoutsCreate.Text = "Layouts aus mehrgeschoss. Wid. generieren (ZalsaVex)"
        '
        'CMD_MehrgeschossigObjectsToZ
        '
        Me.CMD_MehrgeschossigObjectsToZ.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_MehrgeschossigObjectsToZ.Location = New System.Drawing.Point(0, 275)
        Me.CMD_MehrgeschossigObjectsToZ.Name = "CMD_MehrgeschossigObjectsToZ"
        Me.CMD_MehrgeschossigObjectsToZ.Size = New System.Drawing.Size(340, 22)
        Me.CMD_MehrgeschossigObjectsToZ.TabIndex = 27
        Me.CMD_MehrgeschossigObjectsToZ.Text = "GIS-Grenzen mehrgeschoss. Wid. auf Z=GeschossID (ZalsaVex)"
        '
        'PAN_AppInfo
        '
        Me.PAN_AppInfo.Controls.Add(Me.TXT_DevEnvInfo)
        Me.PAN_AppInfo.Controls.Add(Me.TXT_DevEnv_AppVersion)
        Me.PAN_AppInfo.Controls.Add(Me.TXT_DevEnv_AppName)
        Me.PAN_AppInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_AppInfo.Location = New System.Drawing.Point(0, 0)
        Me.PAN_AppInfo.Name = "PAN_AppInfo"
        Me.PAN_AppInfo.Size = New System.Drawing.Size(340, 268)
        Me.PAN_AppInfo.TabIndex = 24
        '
        'TXT_DevEnvInfo
        '
        Me.TXT_DevEnvInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DevEnvInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DevEnvInfo.Location = New System.Drawing.Point(4, 5)
        Me.TXT_DevEnvInfo.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_DevEnvInfo.Multiline = True
        Me.TXT_DevEnvInfo.Name = "TXT_DevEnvInfo"
        Me.TXT_DevEnvInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TXT_DevEnvInfo.Size = New System.Drawing.Size(331, 238)
        Me.TXT_DevEnvInfo.TabIndex = 21
        Me.TXT_DevEnvInfo.Text = resources.GetString("TXT_DevEnvInfo.Text")
        '
        'TXT_DevEnv_AppVersion
        '
        Me.TXT_DevEnv_AppVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DevEnv_AppVersion.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DevEnv_AppVersion.Location = New System.Drawing.Point(141, 245)
        Me.TXT_DevEnv_AppVersion.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_DevEnv_AppVersion.Name = "TXT_DevEnv_AppVersion"
        Me.TXT_DevEnv_AppVersion.Size = New System.Drawing.Size(194, 20)
        Me.TXT_DevEnv_AppVersion.TabIndex = 23
        '
        'TXT_DevEnv_AppName
        '
        Me.TXT_DevEnv_AppName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TXT_DevEnv_AppName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DevEnv_AppName.Location = New System.Drawing.Point(4, 245)
        Me.TXT_DevEnv_AppName.Margin = New System.Windows.Forms.Padding(1)
        Me.TXT_DevEnv_AppName.Name = "TXT_DevEnv_AppName"
        Me.TXT_DevEnv_AppName.Size = New System.Drawing.Size(136, 20)
        Me.TXT_DevEnv_AppName.TabIndex = 22
        '
        'CMD_CopyAttBetweenThemes_NutzungZalsaVex
        '
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.Location = New System.Drawing.Point(0, 297)
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.Name = "CMD_CopyAttBetweenThemes_NutzungZalsaVex"
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.Size = New System.Drawing.Size(340, 22)
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.TabIndex = 25
        Me.CMD_CopyAttBetweenThemes_NutzungZalsaVex.Text = "Attribut aus Fremdthema setzen (Nutzung zu Flwi / ZalsaVex)"
        '
        'CMD_CopyAttBetweenThemes
        '
        Me.CMD_CopyAttBetweenThemes.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_CopyAttBetweenThemes.Location = New System.Drawing.Point(0, 319)
        Me.CMD_CopyAttBetweenThemes.Name = "CMD_CopyAttBetweenThemes"
        Me.CMD_CopyAttBetweenThemes.Size = New System.Drawing.Size(340, 22)
        Me.CMD_CopyAttBetweenThemes.TabIndex = 20
        Me.CMD_CopyAttBetweenThemes.Text = "Attribut themenuebergreifend kopieren"
        '
        'CMD_BlockVisibility
        '
        Me.CMD_BlockVisibility.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_BlockVisibility.Location = New System.Drawing.Point(0, 341)
        Me.CMD_BlockVisibility.Name = "CMD_BlockVisibility"
        Me.CMD_BlockVisibility.Size = New System.Drawing.Size(340, 22)
        Me.CMD_BlockVisibility.TabIndex = 19
        Me.CMD_BlockVisibility.Text = "Darstellungsreihenfolgen in Blockdefinitionen neu rechnen"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.CMD_ExportPrim)
        Me.Panel1.Controls.Add(Me.TXT_ExportScaleFilter)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 385)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(340, 25)
        Me.Panel1.TabIndex = 24
        '
        'CMD_ExportPrim
        '
        Me.CMD_ExportPrim.FlatAppearance.BorderSize = 0
        Me.CMD_ExportPrim.Location = New System.Drawing.Point(141, 2)
        Me.CMD_ExportPrim.Name = "CMD_ExportPrim"
        Me.CMD_ExportPrim.Size = New System.Drawing.Size(193, 20)
        Me.CMD_ExportPrim.TabIndex = 28
        Me.CMD_ExportPrim.Text = "Export primitiv"
        '
        'TXT_ExportScaleFilter
        '
        Me.TXT_ExportScaleFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ExportScaleFilter.Location = New System.Drawing.Point(75, 2)
        Me.TXT_ExportScaleFilter.Name = "TXT_ExportScaleFilter"
        Me.TXT_ExportScaleFilter.Size = New System.Drawing.Size(60, 20)
        Me.TXT_ExportScaleFilter.TabIndex = 26
        Me.ToolTipMain.SetToolTip(Me.TXT_ExportScaleFilter, resources.GetString("TXT_ExportScaleFilter.ToolTip"))
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 13)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Maßstabfilter:"
        '
        'CMD_ImportPrim
        '
        Me.CMD_ImportPrim.BackColor = System.Drawing.Color.Red
        Me.CMD_ImportPrim.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_ImportPrim.Location = New System.Drawing.Point(0, 410)
        Me.CMD_ImportPrim.Name = "CMD_ImportPrim"
        Me.CMD_ImportPrim.Size = New System.Drawing.Size(340, 22)
        Me.CMD_ImportPrim.TabIndex = 18
        Me.CMD_ImportPrim.Text = "Import primitiv"
        Me.CMD_ImportPrim.UseVisualStyleBackColor = False
        Me.CMD_ImportPrim.Visible = False
        '
        'CMD_OOCExChange
        '
        Me.CMD_OOCExChange.BackColor = System.Drawing.Color.Red
        Me.CMD_OOCExChange.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_OOCExChange.Location = New System.Drawing.Point(0, 432)
        Me.CMD_OOCExChange.Name = "CMD_OOCExChange"
        Me.CMD_OOCExChange.Size = New System.Drawing.Size(340, 22)
        Me.CMD_OOCExChange.TabIndex = 14
        Me.CMD_OOCExChange.Text = "OOC ExChange"
        Me.CMD_OOCExChange.UseVisualStyleBackColor = False
        Me.CMD_OOCExChange.Visible = False
        '
        'TXT_TextUbernahmeProzent
        '
        Me.TXT_TextUbernahmeProzent.BackColor = System.Drawing.Color.Red
        Me.TXT_TextUbernahmeProzent.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.TXT_TextUbernahmeProzent.Location = New System.Drawing.Point(0, 454)
        Me.TXT_TextUbernahmeProzent.Name = "TXT_TextUbernahmeProzent"
        Me.TXT_TextUbernahmeProzent.Size = New System.Drawing.Size(340, 20)
        Me.TXT_TextUbernahmeProzent.TabIndex = 13
        Me.TXT_TextUbernahmeProzent.Text = "100"
        Me.TXT_TextUbernahmeProzent.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTipMain.SetToolTip(Me.TXT_TextUbernahmeProzent, "Prozent der zu übernehmenden Datensätze für Flächen")
        Me.TXT_TextUbernahmeProzent.Visible = False
        '
        'CMD_AutoAssignByHandleToADO
        '
        Me.CMD_AutoAssignByHandleToADO.BackColor = System.Drawing.Color.Red
        Me.CMD_AutoAssignByHandleToADO.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_AutoAssignByHandleToADO.Location = New System.Drawing.Point(0, 474)
        Me.CMD_AutoAssignByHandleToADO.Name = "CMD_AutoAssignByHandleToADO"
        Me.CMD_AutoAssignByHandleToADO.Size = New System.Drawing.Size(340, 22)
        Me.CMD_AutoAssignByHandleToADO.TabIndex = 12
        Me.CMD_AutoAssignByHandleToADO.Text = "AutoAssignByHandleToADO"
        Me.CMD_AutoAssignByHandleToADO.UseVisualStyleBackColor = False
        Me.CMD_AutoAssignByHandleToADO.Visible = False
        '
        'CMD_AutoAssignByCAO
        '
        Me.CMD_AutoAssignByCAO.BackColor = System.Drawing.Color.Red
        Me.CMD_AutoAssignByCAO.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_AutoAssignByCAO.Location = New System.Drawing.Point(0, 496)
        Me.CMD_AutoAssignByCAO.Name = "CMD_AutoAssignByCAO"
        Me.CMD_AutoAssignByCAO.Size = New System.Drawing.Size(340, 22)
        Me.CMD_AutoAssignByCAO.TabIndex = 11
        Me.CMD_AutoAssignByCAO.Text = "AutoAssignByCAO"
        Me.CMD_AutoAssignByCAO.UseVisualStyleBackColor = False
        Me.CMD_AutoAssignByCAO.Visible = False
        '
        'CMD_TestCaoLink
        '
        Me.CMD_TestCaoLink.BackColor = System.Drawing.Color.Red
        Me.CMD_TestCaoLink.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_TestCaoLink.Location = New System.Drawing.Point(0, 518)
        Me.CMD_TestCaoLink.Name = "CMD_TestCaoLink"
        Me.CMD_TestCaoLink.Size = New System.Drawing.Size(340, 22)
        Me.CMD_TestCaoLink.TabIndex = 10
        Me.CMD_TestCaoLink.Text = "Test CaoLink"
        Me.CMD_TestCaoLink.UseVisualStyleBackColor = False
        Me.CMD_TestCaoLink.Visible = False
        '
        'CMD_CreateAnnoWin
        '
        Me.CMD_CreateAnnoWin.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_CreateAnnoWin.Location = New System.Drawing.Point(0, 540)
        Me.CMD_CreateAnnoWin.Name = "CMD_CreateAnnoWin"
        Me.CMD_CreateAnnoWin.Size = New System.Drawing.Size(340, 22)
        Me.CMD_CreateAnnoWin.TabIndex = 17
        Me.CMD_CreateAnnoWin.Text = "erzeugen Annotations in Fensterbereich"
        '
        'CHK_Kernel_DebugDrawEnable
        '
        Me.CHK_Kernel_DebugDrawEnable.AutoSize = True
        Me.CHK_Kernel_DebugDrawEnable.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CHK_Kernel_DebugDrawEnable.Location = New System.Drawing.Point(0, 606)
        Me.CHK_Kernel_DebugDrawEnable.Name = "CHK_Kernel_DebugDrawEnable"
        Me.CHK_Kernel_DebugDrawEnable.Size = New System.Drawing.Size(340, 17)
        Me.CHK_Kernel_DebugDrawEnable.TabIndex = 8
        Me.CHK_Kernel_DebugDrawEnable.Text = "DebugDrawEnable"
        '
        'CMD_CreateLegendTextBesideAnnotation
        '
        Me.CMD_CreateLegendTextBesideAnnotation.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_CreateLegendTextBesideAnnotation.Location = New System.Drawing.Point(0, 562)
        Me.CMD_CreateLegendTextBesideAnnotation.Name = "CMD_CreateLegendTextBesideAnnotation"
        Me.CMD_CreateLegendTextBesideAnnotation.Size = New System.Drawing.Size(340, 22)
        Me.CMD_CreateLegendTextBesideAnnotation.TabIndex = 28
        Me.CMD_CreateLegendTextBesideAnnotation.Text = "erzeugen Legendentext neben Annotation"
        '
        'CMD_CreateIndexList
        '
        Me.CMD_CreateIndexList.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_CreateIndexList.Location = New System.Drawing.Point(0, 584)
        Me.CMD_CreateIndexList.Name = "CMD_CreateIndexList"
        Me.CMD_CreateIndexList.Size = New System.Drawing.Size(340, 22)
        Me.CMD_CreateIndexList.TabIndex = 29
        Me.CMD_CreateIndexList.Text = "erzeugen einer Liste (Z_INDEX / Z_TEXTLEGENDE)"
        '
        'UC_OOCDevEnv
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PAN_Main)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Name = "UC_OOCDevEnv"
        Me.Size = New System.Drawing.Size(340, 628)
        Me.PAN_Main.ResumeLayout(False)
        Me.PAN_Main.PerformLayout()
        Me.PAN_AppInfo.ResumeLayout(False)
        Me.PAN_AppInfo.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents CMD_Kernel_OpenForm As System.Windows.Forms.Button
    Friend WithEvents PAN_Main As System.Windows.Forms.Panel
    Friend WithEvents CHK_Kernel_DebugDrawEnable As System.Windows.Forms.CheckBox
    Friend WithEvents CMD_TestCaoLink As System.Windows.Forms.Button
    Friend WithEvents CMD_AutoAssignByCAO As System.Windows.Forms.Button
    Friend WithEvents CMD_AutoAssignByHandleToADO As System.Windows.Forms.Button
    Friend WithEvents TXT_TextUbernahmeProzent As System.Windows.Forms.TextBox
    Friend WithEvents ToolTipMain As System.Windows.Forms.ToolTip
    Friend WithEvents CMD_OOCExChange As System.Windows.Forms.Button
    Friend WithEvents CMD_CreateAnnoWin As System.Windows.Forms.Button
    Friend WithEvents CMD_ImportPrim As System.Windows.Forms.Button
    Friend WithEvents CMD_BlockVisibility As System.Windows.Forms.Button
    Friend WithEvents CMD_CopyAttBetweenThemes As System.Windows.Forms.Button
    Friend WithEvents TXT_DevEnvInfo As System.Windows.Forms.TextBox
    Friend WithEvents TXT_DevEnv_AppVersion As System.Windows.Forms.TextBox
    Friend WithEvents TXT_DevEnv_AppName As System.Windows.Forms.TextBox
    Friend WithEvents PAN_AppInfo As System.Windows.Forms.Panel
    Friend WithEvents CMD_CopyAttBetweenThemes_NutzungZalsaVex As System.Windows.Forms.Button
    Friend WithEvents TXT_ExportScaleFilter As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents CMD_ExportPrim As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CMD_MehrgeschossigLayoutsCreate As System.Windows.Forms.Button
    Friend WithEvents CMD_MehrgeschossigObjectsToZ As System.Windows.Forms.Button
    Friend WithEvents CMD_CreateLegendTextBesideAnnotation As System.Windows.Forms.Button
    Friend WithEvents CMD_CreateIndexList As System.Windows.Forms.Button
End Class

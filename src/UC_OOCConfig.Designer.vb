<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCConfig
    Inherits System.Windows.Forms.UserControl

    'UserControl überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TS_Config = New System.Windows.Forms.ToolStrip()
        Me.CMD_ThemeAdd = New System.Windows.Forms.ToolStripButton()
        Me.CMD_ObjectAdd = New System.Windows.Forms.ToolStripButton()
        Me.CMD_AttributeAdd = New System.Windows.Forms.ToolStripButton()
        Me.CMD_DrawFuncAdd = New System.Windows.Forms.ToolStripButton()
        Me.CMD_ItemDelete = New System.Windows.Forms.ToolStripButton()
        Me.CMD_SaveAll = New System.Windows.Forms.ToolStripButton()
        Me.L_Status = New System.Windows.Forms.ToolStripLabel()
        Me.SPLIT_Config = New System.Windows.Forms.SplitContainer()
        Me.TREE_Config = New System.Windows.Forms.TreeView()
        Me.PG_Config = New System.Windows.Forms.PropertyGrid()
        Me.TS_Config.SuspendLayout()
        CType(Me.SPLIT_Config, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SPLIT_Config.Panel1.SuspendLayout()
        Me.SPLIT_Config.Panel2.SuspendLayout()
        Me.SPLIT_Config.SuspendLayout()
        Me.SuspendLayout()
        '
        'TS_Config
        '
        Me.TS_Config.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TS_Config.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMD_ThemeAdd, Me.CMD_ObjectAdd, Me.CMD_AttributeAdd, Me.CMD_DrawFuncAdd, Me.CMD_ItemDelete, Me.CMD_SaveAll, Me.L_Status})
        Me.TS_Config.Location = New System.Drawing.Point(0, 0)
        Me.TS_Config.Name = "TS_Config"
        Me.TS_Config.Size = New System.Drawing.Size(900, 25)
        Me.TS_Config.TabIndex = 0
        '
        'CMD_ThemeAdd
        '
        Me.CMD_ThemeAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ThemeAdd.Name = "CMD_ThemeAdd"
        Me.CMD_ThemeAdd.Text = "Thema +"
        Me.CMD_ThemeAdd.ToolTipText = "Neues Thema anlegen"
        '
        'CMD_ObjectAdd
        '
        Me.CMD_ObjectAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ObjectAdd.Name = "CMD_ObjectAdd"
        Me.CMD_ObjectAdd.Text = "Objekt +"
        Me.CMD_ObjectAdd.ToolTipText = "Neues Objekt im gewählten Thema anlegen"
        '
        'CMD_AttributeAdd
        '
        Me.CMD_AttributeAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_AttributeAdd.Name = "CMD_AttributeAdd"
        Me.CMD_AttributeAdd.Text = "Attribut +"
        Me.CMD_AttributeAdd.ToolTipText = "Neues Attribut des gewählten Objekts anlegen"
        '
        'CMD_DrawFuncAdd
        '
        Me.CMD_DrawFuncAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_DrawFuncAdd.Name = "CMD_DrawFuncAdd"
        Me.CMD_DrawFuncAdd.Text = "Zeichenfunktion +"
        Me.CMD_DrawFuncAdd.ToolTipText = "Neue Zeichenfunktion des gewählten Objekts anlegen"
        '
        'CMD_ItemDelete
        '
        Me.CMD_ItemDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemDelete.Name = "CMD_ItemDelete"
        Me.CMD_ItemDelete.Text = "Löschen"
        Me.CMD_ItemDelete.ToolTipText = "Gewähltes Element löschen"
        '
        'CMD_SaveAll
        '
        Me.CMD_SaveAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_SaveAll.Name = "CMD_SaveAll"
        Me.CMD_SaveAll.Text = "Sichern"
        Me.CMD_SaveAll.ToolTipText = "Alle Änderungen in der Konfigurationsdatenbank sichern"
        '
        'L_Status
        '
        Me.L_Status.Name = "L_Status"
        Me.L_Status.Text = ""
        '
        'SPLIT_Config
        '
        Me.SPLIT_Config.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SPLIT_Config.Location = New System.Drawing.Point(0, 25)
        Me.SPLIT_Config.Name = "SPLIT_Config"
        '
        'SPLIT_Config.Panel1
        '
        Me.SPLIT_Config.Panel1.Controls.Add(Me.TREE_Config)
        '
        'SPLIT_Config.Panel2
        '
        Me.SPLIT_Config.Panel2.Controls.Add(Me.PG_Config)
        Me.SPLIT_Config.Size = New System.Drawing.Size(900, 475)
        Me.SPLIT_Config.SplitterDistance = 420
        Me.SPLIT_Config.TabIndex = 1
        '
        'TREE_Config
        '
        Me.TREE_Config.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TREE_Config.HideSelection = False
        Me.TREE_Config.Location = New System.Drawing.Point(0, 0)
        Me.TREE_Config.Name = "TREE_Config"
        Me.TREE_Config.ShowNodeToolTips = True
        Me.TREE_Config.Size = New System.Drawing.Size(420, 475)
        Me.TREE_Config.TabIndex = 0
        '
        'PG_Config
        '
        Me.PG_Config.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_Config.Location = New System.Drawing.Point(0, 0)
        Me.PG_Config.Name = "PG_Config"
        Me.PG_Config.Size = New System.Drawing.Size(476, 475)
        Me.PG_Config.TabIndex = 0
        Me.PG_Config.ToolbarVisible = False
        '
        'UC_OOCConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SPLIT_Config)
        Me.Controls.Add(Me.TS_Config)
        Me.Name = "UC_OOCConfig"
        Me.Size = New System.Drawing.Size(900, 500)
        Me.TS_Config.ResumeLayout(False)
        Me.TS_Config.PerformLayout()
        Me.SPLIT_Config.Panel1.ResumeLayout(False)
        Me.SPLIT_Config.Panel2.ResumeLayout(False)
        CType(Me.SPLIT_Config, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SPLIT_Config.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TS_Config As System.Windows.Forms.ToolStrip
    Friend WithEvents CMD_ThemeAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_ObjectAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_AttributeAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_DrawFuncAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_ItemDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_SaveAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents L_Status As System.Windows.Forms.ToolStripLabel
    Friend WithEvents SPLIT_Config As System.Windows.Forms.SplitContainer
    Friend WithEvents TREE_Config As System.Windows.Forms.TreeView
    Friend WithEvents PG_Config As System.Windows.Forms.PropertyGrid

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCMultipleObjects
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PAN_YesNoHelp = New System.Windows.Forms.Panel()
        Me.CMD_Help = New System.Windows.Forms.Button()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.PAN_OOCObjects = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.CMD_OOCObjectMaster_ShowAtts = New System.Windows.Forms.Button()
        Me.CMD_SubObject_Delete = New System.Windows.Forms.Button()
        Me.CMD_SubObject_MoveDown = New System.Windows.Forms.Button()
        Me.CMD_SubObject_MoveUp = New System.Windows.Forms.Button()
        Me.LST_OOCSubObjects = New System.Windows.Forms.ListView()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.TREE_OOCObjectStructure = New System.Windows.Forms.TreeView()
        Me.Label01 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.UC_OOCAttributes = New TORTERIO.OOC.UC_OOCAttributes()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PAN_YesNoHelp.SuspendLayout()
        Me.PAN_OOCObjects.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_YesNoHelp
        '
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Help)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Cancel)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_OK)
        Me.PAN_YesNoHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_YesNoHelp.Location = New System.Drawing.Point(0, 252)
        Me.PAN_YesNoHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_YesNoHelp.Name = "PAN_YesNoHelp"
        Me.PAN_YesNoHelp.Size = New System.Drawing.Size(685, 24)
        Me.PAN_YesNoHelp.TabIndex = 1
        '
        'CMD_Help
        '
        Me.CMD_Help.Enabled = False
        Me.CMD_Help.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Help.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Help.Location = New System.Drawing.Point(1, 2)
        Me.CMD_Help.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Help.Name = "CMD_Help"
        Me.CMD_Help.Size = New System.Drawing.Size(60, 22)
        Me.CMD_Help.TabIndex = 2
        Me.CMD_Help.Text = "Hilfe"
        Me.CMD_Help.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Cancel.Location = New System.Drawing.Point(63, 2)
        Me.CMD_Cancel.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(60, 22)
        Me.CMD_Cancel.TabIndex = 1
        Me.CMD_Cancel.Text = "Abbruch"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(125, 2)
        Me.CMD_OK.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(559, 22)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(428, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(4, 252)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'PAN_OOCObjects
        '
        Me.PAN_OOCObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_OOCObjects.Controls.Add(Me.Panel3)
        Me.PAN_OOCObjects.Controls.Add(Me.Splitter2)
        Me.PAN_OOCObjects.Controls.Add(Me.Panel2)
        Me.PAN_OOCObjects.Controls.Add(Me.Label01)
        Me.PAN_OOCObjects.Dock = System.Windows.Forms.DockStyle.Left
        Me.PAN_OOCObjects.Location = New System.Drawing.Point(0, 0)
        Me.PAN_OOCObjects.MinimumSize = New System.Drawing.Size(190, 250)
        Me.PAN_OOCObjects.Name = "PAN_OOCObjects"
        Me.PAN_OOCObjects.Size = New System.Drawing.Size(428, 252)
        Me.PAN_OOCObjects.TabIndex = 4
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.CMD_OOCObjectMaster_ShowAtts)
        Me.Panel3.Controls.Add(Me.CMD_SubObject_Delete)
        Me.Panel3.Controls.Add(Me.CMD_SubObject_MoveDown)
        Me.Panel3.Controls.Add(Me.CMD_SubObject_MoveUp)
        Me.Panel3.Controls.Add(Me.LST_OOCSubObjects)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(204, 18)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(222, 232)
        Me.Panel3.TabIndex = 13
        '
        'CMD_OOCObjectMaster_ShowAtts
        '
        Me.CMD_OOCObjectMaster_ShowAtts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OOCObjectMaster_ShowAtts.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OOCObjectMaster_ShowAtts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OOCObjectMaster_ShowAtts.Location = New System.Drawing.Point(1, 1)
        Me.CMD_OOCObjectMaster_ShowAtts.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OOCObjectMaster_ShowAtts.Name = "CMD_OOCObjectMaster_ShowAtts"
        Me.CMD_OOCObjectMaster_ShowAtts.Size = New System.Drawing.Size(199, 22)
        Me.CMD_OOCObjectMaster_ShowAtts.TabIndex = 6
        Me.CMD_OOCObjectMaster_ShowAtts.Text = "Haupt-Attribute"
        Me.CMD_OOCObjectMaster_ShowAtts.UseVisualStyleBackColor = True
        '
        'CMD_SubObject_Delete
        '
        Me.CMD_SubObject_Delete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_SubObject_Delete.Enabled = False
        Me.CMD_SubObject_Delete.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SubObject_Delete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SubObject_Delete.Image = My.Resources.Resources.Delete_RowSingle_16x16
        Me.CMD_SubObject_Delete.Location = New System.Drawing.Point(201, 191)
        Me.CMD_SubObject_Delete.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_SubObject_Delete.Name = "CMD_SubObject_Delete"
        Me.CMD_SubObject_Delete.Size = New System.Drawing.Size(20, 40)
        Me.CMD_SubObject_Delete.TabIndex = 5
        Me.CMD_SubObject_Delete.UseVisualStyleBackColor = True
        '
        'CMD_SubObject_MoveDown
        '
        Me.CMD_SubObject_MoveDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_SubObject_MoveDown.Enabled = False
        Me.CMD_SubObject_MoveDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SubObject_MoveDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SubObject_MoveDown.Image = My.Resources.Resources.Arrow_Down_16x16
        Me.CMD_SubObject_MoveDown.Location = New System.Drawing.Point(201, 43)
        Me.CMD_SubObject_MoveDown.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_SubObject_MoveDown.Name = "CMD_SubObject_MoveDown"
        Me.CMD_SubObject_MoveDown.Size = New System.Drawing.Size(20, 40)
        Me.CMD_SubObject_MoveDown.TabIndex = 4
        Me.CMD_SubObject_MoveDown.UseVisualStyleBackColor = True
        '
        'CMD_SubObject_MoveUp
        '
        Me.CMD_SubObject_MoveUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_SubObject_MoveUp.Enabled = False
        Me.CMD_SubObject_MoveUp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SubObject_MoveUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SubObject_MoveUp.Image = My.Resources.Resources.Arrow_Up_16x16
        Me.CMD_SubObject_MoveUp.Location = New System.Drawing.Point(201, 1)
        Me.CMD_SubObject_MoveUp.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_SubObject_MoveUp.Name = "CMD_SubObject_MoveUp"
        Me.CMD_SubObject_MoveUp.Size = New System.Drawing.Size(20, 40)
        Me.CMD_SubObject_MoveUp.TabIndex = 3
        Me.CMD_SubObject_MoveUp.UseVisualStyleBackColor = True
        '
        'LST_OOCSubObjects
        '
        Me.LST_OOCSubObjects.AllowDrop = True
        Me.LST_OOCSubObjects.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LST_OOCSubObjects.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LST_OOCSubObjects.FullRowSelect = True
        Me.LST_OOCSubObjects.GridLines = True
        Me.LST_OOCSubObjects.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.LST_OOCSubObjects.HideSelection = False
        Me.LST_OOCSubObjects.Location = New System.Drawing.Point(1, 24)
        Me.LST_OOCSubObjects.Margin = New System.Windows.Forms.Padding(1)
        Me.LST_OOCSubObjects.MultiSelect = False
        Me.LST_OOCSubObjects.Name = "LST_OOCSubObjects"
        Me.LST_OOCSubObjects.Size = New System.Drawing.Size(199, 207)
        Me.LST_OOCSubObjects.TabIndex = 0
        Me.LST_OOCSubObjects.UseCompatibleStateImageBehavior = False
        Me.LST_OOCSubObjects.View = System.Windows.Forms.View.List
        '
        'Splitter2
        '
        Me.Splitter2.Location = New System.Drawing.Point(200, 18)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(4, 232)
        Me.Splitter2.TabIndex = 12
        Me.Splitter2.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.TREE_OOCObjectStructure)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 18)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(200, 232)
        Me.Panel2.TabIndex = 11
        '
        'TREE_OOCObjectStructure
        '
        Me.TREE_OOCObjectStructure.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TREE_OOCObjectStructure.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TREE_OOCObjectStructure.FullRowSelect = True
        Me.TREE_OOCObjectStructure.HideSelection = False
        Me.TREE_OOCObjectStructure.Indent = 19
        Me.TREE_OOCObjectStructure.ItemHeight = 14
        Me.TREE_OOCObjectStructure.Location = New System.Drawing.Point(1, 1)
        Me.TREE_OOCObjectStructure.Margin = New System.Windows.Forms.Padding(1)
        Me.TREE_OOCObjectStructure.Name = "TREE_OOCObjectStructure"
        Me.TREE_OOCObjectStructure.ShowNodeToolTips = True
        Me.TREE_OOCObjectStructure.Size = New System.Drawing.Size(199, 230)
        Me.TREE_OOCObjectStructure.TabIndex = 10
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
        Me.Label01.Size = New System.Drawing.Size(426, 18)
        Me.Label01.TabIndex = 9
        Me.Label01.Text = "OoC-MehrfachObjekte"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.UC_OOCAttributes)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(432, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(253, 252)
        Me.Panel1.TabIndex = 11
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.ButtonsShow = False
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(0, 18)
        Me.UC_OOCAttributes.ManualAttributes = Nothing
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.OOCGeomInfoColl = Nothing
        Me.UC_OOCAttributes.OOCObject = Nothing
        Me.UC_OOCAttributes.SelectedObject = Nothing
        Me.UC_OOCAttributes.SelectedObjects = New Object(-1) {}
        Me.UC_OOCAttributes.ShowReadOnly = False
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(251, 232)
        Me.UC_OOCAttributes.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(251, 18)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "OOC-Attributes"
        '
        'F_OOCMultipleObjects
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(685, 276)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.PAN_OOCObjects)
        Me.Controls.Add(Me.PAN_YesNoHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(400, 300)
        Me.Name = "F_OOCMultipleObjects"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC MultipleObjects"
        Me.PAN_YesNoHelp.ResumeLayout(False)
        Me.PAN_OOCObjects.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_YesNoHelp As System.Windows.Forms.Panel
    Friend WithEvents CMD_Help As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents UC_OOCAttributes As TORTERIO.OOC.UC_OOCAttributes
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents PAN_OOCObjects As System.Windows.Forms.Panel
    Friend WithEvents Label01 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents TREE_OOCObjectStructure As System.Windows.Forms.TreeView
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents LST_OOCSubObjects As System.Windows.Forms.ListView
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents CMD_SubObject_MoveUp As System.Windows.Forms.Button
    Friend WithEvents CMD_SubObject_MoveDown As System.Windows.Forms.Button
    Friend WithEvents CMD_SubObject_Delete As System.Windows.Forms.Button
    Friend WithEvents CMD_OOCObjectMaster_ShowAtts As System.Windows.Forms.Button
End Class

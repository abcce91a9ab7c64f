<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCProperties
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PAN_DistTop = New System.Windows.Forms.Panel()
        Me.PAN_Main_DBSelect = New System.Windows.Forms.Panel()
        Me.PAN_DBSelect_MetaDB = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.UC_DBSelect_MetaDB = New TORTERIO.TORTERIOTools.UC_DataBaseSelect()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.PAN_DBSelect_ConfigDB = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.UC_DBSelect_ConfigDB = New TORTERIO.TORTERIOTools.UC_DataBaseSelect()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PAN_ConfigProperties = New System.Windows.Forms.Panel()
        Me.PG_ConfigProperties = New System.Windows.Forms.PropertyGrid()
        Me.PAN_ConfigSave = New System.Windows.Forms.Panel()
        Me.CMD_ConfigImportFromFile = New System.Windows.Forms.Button()
        Me.CMD_ConfigExportToFile = New System.Windows.Forms.Button()
        Me.CMD_SettingsSave = New System.Windows.Forms.Button()
        Me.PAN_ConfigPropertyCategory = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.COMB_ConfigPropertyCategories = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label01 = New System.Windows.Forms.Label()
        Me.CMD_ConfigStart = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PAN_Main_DBSelect.SuspendLayout()
        Me.PAN_DBSelect_MetaDB.SuspendLayout()
        Me.PAN_DBSelect_ConfigDB.SuspendLayout()
        Me.PAN_ConfigProperties.SuspendLayout()
        Me.PAN_ConfigSave.SuspendLayout()
        Me.PAN_ConfigPropertyCategory.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_DistTop
        '
        Me.PAN_DistTop.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_DistTop.Location = New System.Drawing.Point(0, 527)
        Me.PAN_DistTop.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_DistTop.Name = "PAN_DistTop"
        Me.PAN_DistTop.Size = New System.Drawing.Size(587, 5)
        Me.PAN_DistTop.TabIndex = 2
        '
        'PAN_Main_DBSelect
        '
        Me.PAN_Main_DBSelect.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_Main_DBSelect.Controls.Add(Me.PAN_DBSelect_MetaDB)
        Me.PAN_Main_DBSelect.Controls.Add(Me.Splitter1)
        Me.PAN_Main_DBSelect.Controls.Add(Me.PAN_DBSelect_ConfigDB)
        Me.PAN_Main_DBSelect.Controls.Add(Me.Label2)
        Me.PAN_Main_DBSelect.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_Main_DBSelect.Location = New System.Drawing.Point(0, 5)
        Me.PAN_Main_DBSelect.Margin = New System.Windows.Forms.Padding(1)
        Me.PAN_Main_DBSelect.Name = "PAN_Main_DBSelect"
        Me.PAN_Main_DBSelect.Size = New System.Drawing.Size(587, 124)
        Me.PAN_Main_DBSelect.TabIndex = 3
        Me.PAN_Main_DBSelect.Visible = False
        '
        'PAN_DBSelect_MetaDB
        '
        Me.PAN_DBSelect_MetaDB.Controls.Add(Me.Label3)
        Me.PAN_DBSelect_MetaDB.Controls.Add(Me.UC_DBSelect_MetaDB)
        Me.PAN_DBSelect_MetaDB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_DBSelect_MetaDB.Location = New System.Drawing.Point(0, 74)
        Me.PAN_DBSelect_MetaDB.Name = "PAN_DBSelect_MetaDB"
        Me.PAN_DBSelect_MetaDB.Size = New System.Drawing.Size(585, 48)
        Me.PAN_DBSelect_MetaDB.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(2, 4)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Meta-Datenbank:"
        '
        'UC_DBSelect_MetaDB
        '
        Me.UC_DBSelect_MetaDB.AccessFullFileName = ""
        Me.UC_DBSelect_MetaDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UC_DBSelect_MetaDB.Caption = "Select Database"
        Me.UC_DBSelect_MetaDB.CaptionShow = False
        Me.UC_DBSelect_MetaDB.ConnectionString = ""
        Me.UC_DBSelect_MetaDB.Location = New System.Drawing.Point(99, 1)
        Me.UC_DBSelect_MetaDB.Margin = New System.Windows.Forms.Padding(1)
        Me.UC_DBSelect_MetaDB.Name = "UC_DBSelect_MetaDB"
        Me.UC_DBSelect_MetaDB.Size = New System.Drawing.Size(487, 46)
        Me.UC_DBSelect_MetaDB.SQLiteFullFileName = ""
        Me.UC_DBSelect_MetaDB.TabIndex = 6
        '
        'Splitter1
        '
        Me.Splitter1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 70)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(585, 4)
        Me.Splitter1.TabIndex = 9
        Me.Splitter1.TabStop = False
        '
        'PAN_DBSelect_ConfigDB
        '
        Me.PAN_DBSelect_ConfigDB.Controls.Add(Me.Label1)
        Me.PAN_DBSelect_ConfigDB.Controls.Add(Me.UC_DBSelect_ConfigDB)
        Me.PAN_DBSelect_ConfigDB.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DBSelect_ConfigDB.Location = New System.Drawing.Point(0, 22)
        Me.PAN_DBSelect_ConfigDB.Margin = New System.Windows.Forms.Padding(1)
        Me.PAN_DBSelect_ConfigDB.Name = "PAN_DBSelect_ConfigDB"
        Me.PAN_DBSelect_ConfigDB.Size = New System.Drawing.Size(585, 48)
        Me.PAN_DBSelect_ConfigDB.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(2, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Config-Datenbank:"
        '
        'UC_DBSelect_ConfigDB
        '
        Me.UC_DBSelect_ConfigDB.AccessFullFileName = ""
        Me.UC_DBSelect_ConfigDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.UC_DBSelect_ConfigDB.Caption = "Select Database"
        Me.UC_DBSelect_ConfigDB.CaptionShow = False
        Me.UC_DBSelect_ConfigDB.ConnectionString = ""
        Me.UC_DBSelect_ConfigDB.Location = New System.Drawing.Point(99, 1)
        Me.UC_DBSelect_ConfigDB.Margin = New System.Windows.Forms.Padding(1)
        Me.UC_DBSelect_ConfigDB.Name = "UC_DBSelect_ConfigDB"
        Me.UC_DBSelect_ConfigDB.Size = New System.Drawing.Size(487, 46)
        Me.UC_DBSelect_ConfigDB.SQLiteFullFileName = ""
        Me.UC_DBSelect_ConfigDB.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!)
        Me.Label2.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label2.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(585, 22)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Konfigurationsdatenbank - Verbindungseinstellung"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PAN_ConfigProperties
        '
        Me.PAN_ConfigProperties.Controls.Add(Me.PG_ConfigProperties)
        Me.PAN_ConfigProperties.Controls.Add(Me.PAN_ConfigSave)
        Me.PAN_ConfigProperties.Controls.Add(Me.PAN_ConfigPropertyCategory)
        Me.PAN_ConfigProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_ConfigProperties.Location = New System.Drawing.Point(0, 147)
        Me.PAN_ConfigProperties.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_ConfigProperties.Name = "PAN_ConfigProperties"
        Me.PAN_ConfigProperties.Size = New System.Drawing.Size(587, 380)
        Me.PAN_ConfigProperties.TabIndex = 11
        '
        'PG_ConfigProperties
        '
        Me.PG_ConfigProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_ConfigProperties.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PG_ConfigProperties.Location = New System.Drawing.Point(0, 26)
        Me.PG_ConfigProperties.Name = "PG_ConfigProperties"
        Me.PG_ConfigProperties.Size = New System.Drawing.Size(587, 306)
        Me.PG_ConfigProperties.TabIndex = 5
        Me.PG_ConfigProperties.ToolbarVisible = False
        '
        'PAN_ConfigSave
        '
        Me.PAN_ConfigSave.Controls.Add(Me.CMD_ConfigImportFromFile)
        Me.PAN_ConfigSave.Controls.Add(Me.CMD_ConfigExportToFile)
        Me.PAN_ConfigSave.Controls.Add(Me.CMD_SettingsSave)
        Me.PAN_ConfigSave.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_ConfigSave.Location = New System.Drawing.Point(0, 332)
        Me.PAN_ConfigSave.Name = "PAN_ConfigSave"
        Me.PAN_ConfigSave.Size = New System.Drawing.Size(587, 48)
        Me.PAN_ConfigSave.TabIndex = 17
        '
        'CMD_ConfigImportFromFile
        '
        Me.CMD_ConfigImportFromFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_ConfigImportFromFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CMD_ConfigImportFromFile.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_ConfigImportFromFile.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ConfigImportFromFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigImportFromFile.Location = New System.Drawing.Point(291, 24)
        Me.CMD_ConfigImportFromFile.Name = "CMD_ConfigImportFromFile"
        Me.CMD_ConfigImportFromFile.Size = New System.Drawing.Size(296, 24)
        Me.CMD_ConfigImportFromFile.TabIndex = 18
        Me.CMD_ConfigImportFromFile.Text = "Eigenschaften importieren"
        '
        'CMD_ConfigExportToFile
        '
        Me.CMD_ConfigExportToFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_ConfigExportToFile.Dock = System.Windows.Forms.DockStyle.Left
        Me.CMD_ConfigExportToFile.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_ConfigExportToFile.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ConfigExportToFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigExportToFile.Location = New System.Drawing.Point(0, 24)
        Me.CMD_ConfigExportToFile.Name = "CMD_ConfigExportToFile"
        Me.CMD_ConfigExportToFile.Size = New System.Drawing.Size(291, 24)
        Me.CMD_ConfigExportToFile.TabIndex = 17
        Me.CMD_ConfigExportToFile.Text = "Eigenschaften exportieren"
        '
        'CMD_SettingsSave
        '
        Me.CMD_SettingsSave.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_SettingsSave.Dock = System.Windows.Forms.DockStyle.Top
        Me.CMD_SettingsSave.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_SettingsSave.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SettingsSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SettingsSave.Location = New System.Drawing.Point(0, 0)
        Me.CMD_SettingsSave.Name = "CMD_SettingsSave"
        Me.CMD_SettingsSave.Size = New System.Drawing.Size(587, 24)
        Me.CMD_SettingsSave.TabIndex = 16
        Me.CMD_SettingsSave.Text = "Eigenschaften als Vorgaben speichern"
        '
        'PAN_ConfigPropertyCategory
        '
        Me.PAN_ConfigPropertyCategory.Controls.Add(Me.Panel1)
        Me.PAN_ConfigPropertyCategory.Controls.Add(Me.Label4)
        Me.PAN_ConfigPropertyCategory.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_ConfigPropertyCategory.Location = New System.Drawing.Point(0, 0)
        Me.PAN_ConfigPropertyCategory.Name = "PAN_ConfigPropertyCategory"
        Me.PAN_ConfigPropertyCategory.Size = New System.Drawing.Size(587, 26)
        Me.PAN_ConfigPropertyCategory.TabIndex = 1
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.COMB_ConfigPropertyCategories)
        Me.Panel1.Location = New System.Drawing.Point(64, 3)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(1, 3, 3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(520, 20)
        Me.Panel1.TabIndex = 5
        '
        'COMB_ConfigPropertyCategories
        '
        Me.COMB_ConfigPropertyCategories.Dock = System.Windows.Forms.DockStyle.Fill
        Me.COMB_ConfigPropertyCategories.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_ConfigPropertyCategories.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_ConfigPropertyCategories.FormattingEnabled = True
        Me.COMB_ConfigPropertyCategories.IntegralHeight = False
        Me.COMB_ConfigPropertyCategories.ItemHeight = 13
        Me.COMB_ConfigPropertyCategories.Location = New System.Drawing.Point(0, 0)
        Me.COMB_ConfigPropertyCategories.Margin = New System.Windows.Forms.Padding(0, 3, 3, 3)
        Me.COMB_ConfigPropertyCategories.Name = "COMB_ConfigPropertyCategories"
        Me.COMB_ConfigPropertyCategories.Size = New System.Drawing.Size(518, 21)
        Me.COMB_ConfigPropertyCategories.TabIndex = 0
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(0, 7)
        Me.Label4.Margin = New System.Windows.Forms.Padding(0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(55, 13)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Kategorie:"
        '
        'Label01
        '
        Me.Label01.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label01.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label01.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label01.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label01.Location = New System.Drawing.Point(0, 532)
        Me.Label01.Margin = New System.Windows.Forms.Padding(0)
        Me.Label01.Name = "Label01"
        Me.Label01.Size = New System.Drawing.Size(587, 18)
        Me.Label01.TabIndex = 12
        Me.Label01.Text = "TORTERIO OoC: Konfiguration Themen/Darstellung"
        '
        'CMD_ConfigStart
        '
        Me.CMD_ConfigStart.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CMD_ConfigStart.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ConfigStart.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigStart.Location = New System.Drawing.Point(0, 550)
        Me.CMD_ConfigStart.Name = "CMD_ConfigStart"
        Me.CMD_ConfigStart.Size = New System.Drawing.Size(587, 22)
        Me.CMD_ConfigStart.TabIndex = 16
        Me.CMD_ConfigStart.Text = "OoC - Themen-/Darstellungskonfiguration starten"
        Me.CMD_ConfigStart.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label5.Location = New System.Drawing.Point(0, 129)
        Me.Label5.Margin = New System.Windows.Forms.Padding(0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(587, 18)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "TORTERIO OoC: Konfiguration Programm"
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(587, 5)
        Me.Panel2.TabIndex = 17
        '
        'UC_OOCProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.PAN_ConfigProperties)
        Me.Controls.Add(Me.PAN_DistTop)
        Me.Controls.Add(Me.Label01)
        Me.Controls.Add(Me.CMD_ConfigStart)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.PAN_Main_DBSelect)
        Me.Controls.Add(Me.Panel2)
        Me.Name = "UC_OOCProperties"
        Me.Size = New System.Drawing.Size(587, 572)
        Me.PAN_Main_DBSelect.ResumeLayout(False)
        Me.PAN_DBSelect_MetaDB.ResumeLayout(False)
        Me.PAN_DBSelect_MetaDB.PerformLayout()
        Me.PAN_DBSelect_ConfigDB.ResumeLayout(False)
        Me.PAN_DBSelect_ConfigDB.PerformLayout()
        Me.PAN_ConfigProperties.ResumeLayout(False)
        Me.PAN_ConfigSave.ResumeLayout(False)
        Me.PAN_ConfigPropertyCategory.ResumeLayout(False)
        Me.PAN_ConfigPropertyCategory.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DistTop As System.Windows.Forms.Panel
    Friend WithEvents PAN_Main_DBSelect As System.Windows.Forms.Panel
    Friend WithEvents PAN_DBSelect_MetaDB As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents UC_DBSelect_MetaDB As TORTERIO.TORTERIOTools.UC_DataBaseSelect
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents PAN_DBSelect_ConfigDB As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents UC_DBSelect_ConfigDB As TORTERIO.TORTERIOTools.UC_DataBaseSelect
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PAN_ConfigProperties As System.Windows.Forms.Panel
    Friend WithEvents PG_ConfigProperties As System.Windows.Forms.PropertyGrid
    Friend WithEvents PAN_ConfigPropertyCategory As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents COMB_ConfigPropertyCategories As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label01 As System.Windows.Forms.Label
    Friend WithEvents CMD_ConfigStart As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PAN_ConfigSave As System.Windows.Forms.Panel
    Friend WithEvents CMD_SettingsSave As System.Windows.Forms.Button
    Friend WithEvents CMD_ConfigImportFromFile As System.Windows.Forms.Button
    Friend WithEvents CMD_ConfigExportToFile As System.Windows.Forms.Button

End Class

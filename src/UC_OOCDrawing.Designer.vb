<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_OOCDrawing
    Inherits System.Windows.Forms.UserControl

    'UserControl1 überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_OOCDrawing))
        Me.PAN_DrawingDispRep = New System.Windows.Forms.Panel()
        Me.DGV_DrawingDispRep = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DGV_DrawingDispRep_ScaleOverwrite = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DGV_DrawingDispRep_Active = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.PAN_DrawingDispRep_CancelSave = New System.Windows.Forms.Panel()
        Me.CMD_DrawingDispRep_Save = New System.Windows.Forms.Button()
        Me.CMD_DrawingDispRep_Cancel = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.PAN_DrawingProperties = New System.Windows.Forms.Panel()
        Me.PAN_DrawingThemes = New System.Windows.Forms.Panel()
        Me.DGV_DrawingThemes = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.NameLong = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DGV_DrawingTheme_Status = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.PAN_DrawingThemes_CancelSave = New System.Windows.Forms.Panel()
        Me.CMD_DrawingThemes_Save = New System.Windows.Forms.Button()
        Me.CMD_DrawingThemes_Cancel = New System.Windows.Forms.Button()
        Me.SPLIT_DrawingThemes = New System.Windows.Forms.Splitter()
        Me.PAN_DrawingThemes_Functions = New System.Windows.Forms.Panel()
        Me.CMD_DrawingThemes_CADtoGIS = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PG_DrawingProperties = New System.Windows.Forms.PropertyGrid()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SPLIT_Main = New System.Windows.Forms.Splitter()
        Me.TTDrawing = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label01 = New System.Windows.Forms.Label()
        Me.Panel_RandUnten = New System.Windows.Forms.Panel()
        Me.PAN_DrawingDispRep.SuspendLayout()
        CType(Me.DGV_DrawingDispRep, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PAN_DrawingDispRep_CancelSave.SuspendLayout()
        Me.PAN_DrawingProperties.SuspendLayout()
        Me.PAN_DrawingThemes.SuspendLayout()
        CType(Me.DGV_DrawingThemes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PAN_DrawingThemes_CancelSave.SuspendLayout()
        Me.PAN_DrawingThemes_Functions.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_DrawingDispRep
        '
        Me.PAN_DrawingDispRep.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_DrawingDispRep.Controls.Add(Me.DGV_DrawingDispRep)
        Me.PAN_DrawingDispRep.Controls.Add(Me.PAN_DrawingDispRep_CancelSave)
        Me.PAN_DrawingDispRep.Controls.Add(Me.Label3)
        Me.PAN_DrawingDispRep.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_DrawingDispRep.Location = New System.Drawing.Point(0, 269)
        Me.PAN_DrawingDispRep.MinimumSize = New System.Drawing.Size(220, 60)
        Me.PAN_DrawingDispRep.Name = "PAN_DrawingDispRep"
        Me.PAN_DrawingDispRep.Size = New System.Drawing.Size(398, 549)
        Me.PAN_DrawingDispRep.TabIndex = 8
        Me.PAN_DrawingDispRep.Tag = ""
        '
        'DGV_DrawingDispRep
        '
        Me.DGV_DrawingDispRep.AllowUserToDeleteRows = False
        Me.DGV_DrawingDispRep.AllowUserToResizeRows = False
        Me.DGV_DrawingDispRep.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_DrawingDispRep.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DGV_DrawingDispRep.BackgroundColor = System.Drawing.SystemColors.Control
        Me.DGV_DrawingDispRep.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DGV_DrawingDispRep.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_DrawingDispRep.ColumnHeadersHeight = 18
        Me.DGV_DrawingDispRep.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DGV_DrawingDispRep.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn3, Me.DGV_DrawingDispRep_ScaleOverwrite, Me.DGV_DrawingDispRep_Active})
        Me.DGV_DrawingDispRep.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_DrawingDispRep.EnableHeadersVisualStyles = False
        Me.DGV_DrawingDispRep.Location = New System.Drawing.Point(0, 15)
        Me.DGV_DrawingDispRep.Margin = New System.Windows.Forms.Padding(1)
        Me.DGV_DrawingDispRep.Name = "DGV_DrawingDispRep"
        Me.DGV_DrawingDispRep.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_DrawingDispRep.RowHeadersVisible = False
        Me.DGV_DrawingDispRep.RowHeadersWidth = 20
        Me.DGV_DrawingDispRep.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DGV_DrawingDispRep.RowTemplate.Height = 20
        Me.DGV_DrawingDispRep.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DGV_DrawingDispRep.Size = New System.Drawing.Size(396, 511)
        Me.DGV_DrawingDispRep.TabIndex = 13
        Me.DGV_DrawingDispRep.Text = "DataGridView1"
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.DataPropertyName = "Name"
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.ControlLightLight
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle10
        Me.DataGridViewTextBoxColumn1.FillWeight = 150.0!
        Me.DataGridViewTextBoxColumn1.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.DataPropertyName = "M1"
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.ControlLightLight
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.DataGridViewTextBoxColumn3.DefaultCellStyle = DataGridViewCellStyle11
        Me.DataGridViewTextBoxColumn3.FillWeight = 42.0!
        Me.DataGridViewTextBoxColumn3.HeaderText = "Massstab Vorgabe"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        '
        'DGV_DrawingDispRep_ScaleOverwrite
        '
        Me.DGV_DrawingDispRep_ScaleOverwrite.DataPropertyName = "M2"
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.ControlLightLight
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.DGV_DrawingDispRep_ScaleOverwrite.DefaultCellStyle = DataGridViewCellStyle12
        Me.DGV_DrawingDispRep_ScaleOverwrite.FillWeight = 60.0!
        Me.DGV_DrawingDispRep_ScaleOverwrite.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DGV_DrawingDispRep_ScaleOverwrite.HeaderText = "Massstab Überschreibung"
        Me.DGV_DrawingDispRep_ScaleOverwrite.Name = "DGV_DrawingDispRep_ScaleOverwrite"
        '
        'DGV_DrawingDispRep_Active
        '
        Me.DGV_DrawingDispRep_Active.DataPropertyName = "Active"
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.ControlLightLight
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.DGV_DrawingDispRep_Active.DefaultCellStyle = DataGridViewCellStyle5
        Me.DGV_DrawingDispRep_Active.FillWeight = 60.0!
        Me.DGV_DrawingDispRep_Active.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DGV_DrawingDispRep_Active.HeaderText = "Aktiviert"
        Me.DGV_DrawingDispRep_Active.Name = "DGV_DrawingDispRep_Active"
        Me.DGV_DrawingDispRep_Active.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        '
        'PAN_DrawingDispRep_CancelSave
        '
        Me.PAN_DrawingDispRep_CancelSave.Controls.Add(Me.CMD_DrawingDispRep_Save)
        Me.PAN_DrawingDispRep_CancelSave.Controls.Add(Me.CMD_DrawingDispRep_Cancel)
        Me.PAN_DrawingDispRep_CancelSave.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_DrawingDispRep_CancelSave.Location = New System.Drawing.Point(0, 526)
        Me.PAN_DrawingDispRep_CancelSave.Name = "PAN_DrawingDispRep_CancelSave"
        Me.PAN_DrawingDispRep_CancelSave.Size = New System.Drawing.Size(396, 21)
        Me.PAN_DrawingDispRep_CancelSave.TabIndex = 15
        '
        'CMD_DrawingDispRep_Save
        '
        Me.CMD_DrawingDispRep_Save.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CMD_DrawingDispRep_Save.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawingDispRep_Save.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingDispRep_Save.Location = New System.Drawing.Point(70, 0)
        Me.CMD_DrawingDispRep_Save.Name = "CMD_DrawingDispRep_Save"
        Me.CMD_DrawingDispRep_Save.Size = New System.Drawing.Size(326, 21)
        Me.CMD_DrawingDispRep_Save.TabIndex = 14
        Me.CMD_DrawingDispRep_Save.Text = "SICHERN"
        '
        'CMD_DrawingDispRep_Cancel
        '
        Me.CMD_DrawingDispRep_Cancel.Dock = System.Windows.Forms.DockStyle.Left
        Me.CMD_DrawingDispRep_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawingDispRep_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingDispRep_Cancel.Location = New System.Drawing.Point(0, 0)
        Me.CMD_DrawingDispRep_Cancel.Name = "CMD_DrawingDispRep_Cancel"
        Me.CMD_DrawingDispRep_Cancel.Size = New System.Drawing.Size(70, 21)
        Me.CMD_DrawingDispRep_Cancel.TabIndex = 15
        Me.CMD_DrawingDispRep_Cancel.Text = "Abbruch"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(396, 15)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Darstellungen (DisplayRepresentations)"
        '
        'PAN_DrawingProperties
        '
        Me.PAN_DrawingProperties.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_DrawingProperties.Controls.Add(Me.PAN_DrawingThemes)
        Me.PAN_DrawingProperties.Controls.Add(Me.PG_DrawingProperties)
        Me.PAN_DrawingProperties.Controls.Add(Me.Label1)
        Me.PAN_DrawingProperties.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_DrawingProperties.Location = New System.Drawing.Point(0, 23)
        Me.PAN_DrawingProperties.Margin = New System.Windows.Forms.Padding(1)
        Me.PAN_DrawingProperties.MinimumSize = New System.Drawing.Size(220, 60)
        Me.PAN_DrawingProperties.Name = "PAN_DrawingProperties"
        Me.PAN_DrawingProperties.Size = New System.Drawing.Size(398, 242)
        Me.PAN_DrawingProperties.TabIndex = 9
        '
        'PAN_DrawingThemes
        '
        Me.PAN_DrawingThemes.BackColor = System.Drawing.Color.Red
        Me.PAN_DrawingThemes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_DrawingThemes.Controls.Add(Me.DGV_DrawingThemes)
        Me.PAN_DrawingThemes.Controls.Add(Me.PAN_DrawingThemes_CancelSave)
        Me.PAN_DrawingThemes.Controls.Add(Me.SPLIT_DrawingThemes)
        Me.PAN_DrawingThemes.Controls.Add(Me.PAN_DrawingThemes_Functions)
        Me.PAN_DrawingThemes.Controls.Add(Me.Label2)
        Me.PAN_DrawingThemes.Location = New System.Drawing.Point(15, 30)
        Me.PAN_DrawingThemes.Margin = New System.Windows.Forms.Padding(1)
        Me.PAN_DrawingThemes.MinimumSize = New System.Drawing.Size(220, 60)
        Me.PAN_DrawingThemes.Name = "PAN_DrawingThemes"
        Me.PAN_DrawingThemes.Size = New System.Drawing.Size(325, 121)
        Me.PAN_DrawingThemes.TabIndex = 11
        Me.PAN_DrawingThemes.Visible = False
        '
        'DGV_DrawingThemes
        '
        Me.DGV_DrawingThemes.AllowUserToDeleteRows = False
        Me.DGV_DrawingThemes.AllowUserToResizeRows = False
        Me.DGV_DrawingThemes.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_DrawingThemes.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DGV_DrawingThemes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DGV_DrawingThemes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_DrawingThemes.ColumnHeadersHeight = 18
        Me.DGV_DrawingThemes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DGV_DrawingThemes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn2, Me.NameLong, Me.DGV_DrawingTheme_Status})
        Me.DGV_DrawingThemes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_DrawingThemes.EnableHeadersVisualStyles = False
        Me.DGV_DrawingThemes.Location = New System.Drawing.Point(0, 15)
        Me.DGV_DrawingThemes.Name = "DGV_DrawingThemes"
        Me.DGV_DrawingThemes.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_DrawingThemes.RowHeadersVisible = False
        Me.DGV_DrawingThemes.RowHeadersWidth = 20
        Me.DGV_DrawingThemes.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DGV_DrawingThemes.RowTemplate.Height = 18
        Me.DGV_DrawingThemes.Size = New System.Drawing.Size(284, 84)
        Me.DGV_DrawingThemes.TabIndex = 7
        Me.DGV_DrawingThemes.Text = "DataGridView1"
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.DataPropertyName = "Name"
        Me.DataGridViewTextBoxColumn2.FillWeight = 106.599!
        Me.DataGridViewTextBoxColumn2.HeaderText = "Name"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        '
        'NameLong
        '
        Me.NameLong.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.NameLong.DataPropertyName = "Name2"
        Me.NameLong.FillWeight = 219.391!
        Me.NameLong.HeaderText = "Name2"
        Me.NameLong.Name = "NameLong"
        Me.NameLong.ReadOnly = True
        '
        'DGV_DrawingTheme_Status
        '
        Me.DGV_DrawingTheme_Status.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DGV_DrawingTheme_Status.DataPropertyName = "Status"
        Me.DGV_DrawingTheme_Status.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.DGV_DrawingTheme_Status.FillWeight = 94.01002!
        Me.DGV_DrawingTheme_Status.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DGV_DrawingTheme_Status.HeaderText = "Status"
        Me.DGV_DrawingTheme_Status.Name = "DGV_DrawingTheme_Status"
        '
        'PAN_DrawingThemes_CancelSave
        '
        Me.PAN_DrawingThemes_CancelSave.Controls.Add(Me.CMD_DrawingThemes_Save)
        Me.PAN_DrawingThemes_CancelSave.Controls.Add(Me.CMD_DrawingThemes_Cancel)
        Me.PAN_DrawingThemes_CancelSave.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_DrawingThemes_CancelSave.Location = New System.Drawing.Point(0, 99)
        Me.PAN_DrawingThemes_CancelSave.Name = "PAN_DrawingThemes_CancelSave"
        Me.PAN_DrawingThemes_CancelSave.Size = New System.Drawing.Size(284, 20)
        Me.PAN_DrawingThemes_CancelSave.TabIndex = 16
        '
        'CMD_DrawingThemes_Save
        '
        Me.CMD_DrawingThemes_Save.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CMD_DrawingThemes_Save.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.CMD_DrawingThemes_Save.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingThemes_Save.Location = New System.Drawing.Point(70, 0)
        Me.CMD_DrawingThemes_Save.Name = "CMD_DrawingThemes_Save"
        Me.CMD_DrawingThemes_Save.Size = New System.Drawing.Size(214, 20)
        Me.CMD_DrawingThemes_Save.TabIndex = 14
        Me.CMD_DrawingThemes_Save.Text = "SICHERN"
        '
        'CMD_DrawingThemes_Cancel
        '
        Me.CMD_DrawingThemes_Cancel.Dock = System.Windows.Forms.DockStyle.Left
        Me.CMD_DrawingThemes_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.CMD_DrawingThemes_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingThemes_Cancel.Location = New System.Drawing.Point(0, 0)
        Me.CMD_DrawingThemes_Cancel.Name = "CMD_DrawingThemes_Cancel"
        Me.CMD_DrawingThemes_Cancel.Size = New System.Drawing.Size(70, 20)
        Me.CMD_DrawingThemes_Cancel.TabIndex = 15
        Me.CMD_DrawingThemes_Cancel.Text = "Abbruch"
        '
        'SPLIT_DrawingThemes
        '
        Me.SPLIT_DrawingThemes.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SPLIT_DrawingThemes.Dock = System.Windows.Forms.DockStyle.Right
        Me.SPLIT_DrawingThemes.Location = New System.Drawing.Point(284, 15)
        Me.SPLIT_DrawingThemes.Name = "SPLIT_DrawingThemes"
        Me.SPLIT_DrawingThemes.Size = New System.Drawing.Size(4, 104)
        Me.SPLIT_DrawingThemes.TabIndex = 6
        Me.SPLIT_DrawingThemes.TabStop = False
        Me.SPLIT_DrawingThemes.Tag = "SplitPercent:10"
        '
        'PAN_DrawingThemes_Functions
        '
        Me.PAN_DrawingThemes_Functions.Controls.Add(Me.CMD_DrawingThemes_CADtoGIS)
        Me.PAN_DrawingThemes_Functions.Dock = System.Windows.Forms.DockStyle.Right
        Me.PAN_DrawingThemes_Functions.Location = New System.Drawing.Point(288, 15)
        Me.PAN_DrawingThemes_Functions.Name = "PAN_DrawingThemes_Functions"
        Me.PAN_DrawingThemes_Functions.Size = New System.Drawing.Size(35, 104)
        Me.PAN_DrawingThemes_Functions.TabIndex = 5
        '
        'CMD_DrawingThemes_CADtoGIS
        '
        Me.CMD_DrawingThemes_CADtoGIS.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CMD_DrawingThemes_CADtoGIS.Dock = System.Windows.Forms.DockStyle.Top
        Me.CMD_DrawingThemes_CADtoGIS.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DrawingThemes_CADtoGIS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DrawingThemes_CADtoGIS.Image = CType(resources.GetObject("CMD_DrawingThemes_CADtoGIS.Image"), System.Drawing.Image)
        Me.CMD_DrawingThemes_CADtoGIS.Location = New System.Drawing.Point(0, 0)
        Me.CMD_DrawingThemes_CADtoGIS.Name = "CMD_DrawingThemes_CADtoGIS"
        Me.CMD_DrawingThemes_CADtoGIS.Size = New System.Drawing.Size(35, 22)
        Me.CMD_DrawingThemes_CADtoGIS.TabIndex = 0
        Me.TTDrawing.SetToolTip(Me.CMD_DrawingThemes_CADtoGIS, "Erzeugen von OOCObjekten aus 'purer' Geometrie" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "nur möglich, wenn das" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "selekti" & _
        "ertes Thema über ein " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "OOCObjekt 'nicht zugewiesen' verfügt.")
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(323, 15)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Themen (Topologien)"
        '
        'PG_DrawingProperties
        '
        Me.PG_DrawingProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_DrawingProperties.Location = New System.Drawing.Point(0, 15)
        Me.PG_DrawingProperties.Margin = New System.Windows.Forms.Padding(1)
        Me.PG_DrawingProperties.Name = "PG_DrawingProperties"
        Me.PG_DrawingProperties.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PG_DrawingProperties.Size = New System.Drawing.Size(396, 225)
        Me.PG_DrawingProperties.TabIndex = 5
        Me.PG_DrawingProperties.ToolbarVisible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(396, 15)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Einstellungen allgemein"
        '
        'SPLIT_Main
        '
        Me.SPLIT_Main.Dock = System.Windows.Forms.DockStyle.Top
        Me.SPLIT_Main.Location = New System.Drawing.Point(0, 265)
        Me.SPLIT_Main.Name = "SPLIT_Main"
        Me.SPLIT_Main.Size = New System.Drawing.Size(398, 4)
        Me.SPLIT_Main.TabIndex = 10
        Me.SPLIT_Main.TabStop = False
        Me.SPLIT_Main.Tag = ""
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(398, 5)
        Me.Panel1.TabIndex = 13
        '
        'Label01
        '
        Me.Label01.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label01.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label01.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label01.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label01.Location = New System.Drawing.Point(0, 5)
        Me.Label01.Margin = New System.Windows.Forms.Padding(0)
        Me.Label01.Name = "Label01"
        Me.Label01.Size = New System.Drawing.Size(398, 18)
        Me.Label01.TabIndex = 15
        Me.Label01.Text = "TORTERIO OoC: Einstellungen Zeichnung"
        '
        'Panel_RandUnten
        '
        Me.Panel_RandUnten.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel_RandUnten.Location = New System.Drawing.Point(0, 818)
        Me.Panel_RandUnten.Name = "Panel_RandUnten"
        Me.Panel_RandUnten.Size = New System.Drawing.Size(398, 5)
        Me.Panel_RandUnten.TabIndex = 17
        '
        'UC_OOCDrawing
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.PAN_DrawingDispRep)
        Me.Controls.Add(Me.Panel_RandUnten)
        Me.Controls.Add(Me.SPLIT_Main)
        Me.Controls.Add(Me.PAN_DrawingProperties)
        Me.Controls.Add(Me.Label01)
        Me.Controls.Add(Me.Panel1)
        Me.Margin = New System.Windows.Forms.Padding(1)
        Me.MinimumSize = New System.Drawing.Size(220, 222)
        Me.Name = "UC_OOCDrawing"
        Me.Size = New System.Drawing.Size(398, 823)
        Me.PAN_DrawingDispRep.ResumeLayout(False)
        CType(Me.DGV_DrawingDispRep, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PAN_DrawingDispRep_CancelSave.ResumeLayout(False)
        Me.PAN_DrawingProperties.ResumeLayout(False)
        Me.PAN_DrawingThemes.ResumeLayout(False)
        CType(Me.DGV_DrawingThemes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PAN_DrawingThemes_CancelSave.ResumeLayout(False)
        Me.PAN_DrawingThemes_Functions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_DrawingDispRep As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents PAN_DrawingProperties As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PG_DrawingProperties As System.Windows.Forms.PropertyGrid
    Friend WithEvents SPLIT_Main As System.Windows.Forms.Splitter
    Friend WithEvents PAN_DrawingThemes As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SPLIT_DrawingThemes As System.Windows.Forms.Splitter
    Friend WithEvents PAN_DrawingThemes_Functions As System.Windows.Forms.Panel
    Friend WithEvents DGV_DrawingDispRep As System.Windows.Forms.DataGridView
    Friend WithEvents DGV_DrawingThemes As System.Windows.Forms.DataGridView
    Friend WithEvents CMD_DrawingDispRep_Save As System.Windows.Forms.Button
    Friend WithEvents PAN_DrawingDispRep_CancelSave As System.Windows.Forms.Panel
    Friend WithEvents CMD_DrawingDispRep_Cancel As System.Windows.Forms.Button
    Friend WithEvents PAN_DrawingThemes_CancelSave As System.Windows.Forms.Panel
    Friend WithEvents CMD_DrawingThemes_Save As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawingThemes_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_DrawingThemes_CADtoGIS As System.Windows.Forms.Button
    Friend WithEvents TTDrawing As System.Windows.Forms.ToolTip
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label01 As System.Windows.Forms.Label
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents NameLong As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DGV_DrawingTheme_Status As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DGV_DrawingDispRep_ScaleOverwrite As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DGV_DrawingDispRep_Active As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Panel_RandUnten As System.Windows.Forms.Panel

End Class

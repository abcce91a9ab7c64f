<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCAttributesFilter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_OOCAttributesFilter))
        Me.PAN_YesNoHelp = New System.Windows.Forms.Panel()
        Me.CMD_Help = New System.Windows.Forms.Button()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PAN_GrossKleinSchreibung = New System.Windows.Forms.Panel()
        Me.OPT_CaseIgnore = New System.Windows.Forms.RadioButton()
        Me.OPT_CaseUse = New System.Windows.Forms.RadioButton()
        Me.PAN_Wertebereich = New System.Windows.Forms.Panel()
        Me.OPT_FilterEinzelwerte = New System.Windows.Forms.RadioButton()
        Me.OPT_FilterBereich = New System.Windows.Forms.RadioButton()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.DGV_Properties = New System.Windows.Forms.DataGridView()
        Me.PropName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PropEval = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.PropValStart = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.PropValEnd = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.L_Description = New System.Windows.Forms.Label()
        Me.PAN_YesNoHelp.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PAN_GrossKleinSchreibung.SuspendLayout()
        Me.PAN_Wertebereich.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.DGV_Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PAN_YesNoHelp
        '
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Help)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Cancel)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_OK)
        Me.PAN_YesNoHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_YesNoHelp.Location = New System.Drawing.Point(0, 320)
        Me.PAN_YesNoHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_YesNoHelp.Name = "PAN_YesNoHelp"
        Me.PAN_YesNoHelp.Size = New System.Drawing.Size(479, 24)
        Me.PAN_YesNoHelp.TabIndex = 1
        '
        'CMD_Help
        '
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
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(125, 2)
        Me.CMD_OK.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(353, 22)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.PAN_GrossKleinSchreibung)
        Me.Panel1.Controls.Add(Me.PAN_Wertebereich)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(479, 40)
        Me.Panel1.TabIndex = 2
        '
        'PAN_GrossKleinSchreibung
        '
        Me.PAN_GrossKleinSchreibung.Controls.Add(Me.OPT_CaseIgnore)
        Me.PAN_GrossKleinSchreibung.Controls.Add(Me.OPT_CaseUse)
        Me.PAN_GrossKleinSchreibung.Location = New System.Drawing.Point(163, 3)
        Me.PAN_GrossKleinSchreibung.Name = "PAN_GrossKleinSchreibung"
        Me.PAN_GrossKleinSchreibung.Size = New System.Drawing.Size(212, 33)
        Me.PAN_GrossKleinSchreibung.TabIndex = 3
        '
        'OPT_CaseIgnore
        '
        Me.OPT_CaseIgnore.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OPT_CaseIgnore.Checked = True
        Me.OPT_CaseIgnore.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_CaseIgnore.Location = New System.Drawing.Point(3, 0)
        Me.OPT_CaseIgnore.Name = "OPT_CaseIgnore"
        Me.OPT_CaseIgnore.Size = New System.Drawing.Size(209, 16)
        Me.OPT_CaseIgnore.TabIndex = 2
        Me.OPT_CaseIgnore.TabStop = True
        Me.OPT_CaseIgnore.Text = "Gr.-/Kl. ignorieren"
        Me.OPT_CaseIgnore.UseVisualStyleBackColor = True
        '
        'OPT_CaseUse
        '
        Me.OPT_CaseUse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OPT_CaseUse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_CaseUse.Location = New System.Drawing.Point(3, 17)
        Me.OPT_CaseUse.Name = "OPT_CaseUse"
        Me.OPT_CaseUse.Size = New System.Drawing.Size(209, 16)
        Me.OPT_CaseUse.TabIndex = 3
        Me.OPT_CaseUse.Text = "Groß-/Kleinschreibung beachten"
        Me.OPT_CaseUse.UseVisualStyleBackColor = True
        '
        'PAN_Wertebereich
        '
        Me.PAN_Wertebereich.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PAN_Wertebereich.Controls.Add(Me.OPT_FilterEinzelwerte)
        Me.PAN_Wertebereich.Controls.Add(Me.OPT_FilterBereich)
        Me.PAN_Wertebereich.Location = New System.Drawing.Point(378, 3)
        Me.PAN_Wertebereich.Name = "PAN_Wertebereich"
        Me.PAN_Wertebereich.Size = New System.Drawing.Size(98, 33)
        Me.PAN_Wertebereich.TabIndex = 2
        '
        'OPT_FilterEinzelwerte
        '
        Me.OPT_FilterEinzelwerte.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OPT_FilterEinzelwerte.Checked = True
        Me.OPT_FilterEinzelwerte.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_FilterEinzelwerte.Location = New System.Drawing.Point(3, 0)
        Me.OPT_FilterEinzelwerte.Name = "OPT_FilterEinzelwerte"
        Me.OPT_FilterEinzelwerte.Size = New System.Drawing.Size(92, 16)
        Me.OPT_FilterEinzelwerte.TabIndex = 0
        Me.OPT_FilterEinzelwerte.TabStop = True
        Me.OPT_FilterEinzelwerte.Text = "Einzelwerte"
        Me.OPT_FilterEinzelwerte.UseVisualStyleBackColor = True
        '
        'OPT_FilterBereich
        '
        Me.OPT_FilterBereich.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OPT_FilterBereich.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.OPT_FilterBereich.Location = New System.Drawing.Point(3, 17)
        Me.OPT_FilterBereich.Name = "OPT_FilterBereich"
        Me.OPT_FilterBereich.Size = New System.Drawing.Size(92, 16)
        Me.OPT_FilterBereich.TabIndex = 1
        Me.OPT_FilterBereich.Text = "Wertebereich"
        Me.OPT_FilterBereich.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.DGV_Properties)
        Me.Panel2.Controls.Add(Me.Splitter1)
        Me.Panel2.Controls.Add(Me.L_Description)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 40)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(479, 280)
        Me.Panel2.TabIndex = 3
        '
        'DGV_Properties
        '
        Me.DGV_Properties.AllowUserToAddRows = False
        Me.DGV_Properties.AllowUserToDeleteRows = False
        Me.DGV_Properties.AllowUserToResizeRows = False
        Me.DGV_Properties.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_Properties.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DGV_Properties.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_Properties.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Properties.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.PropName, Me.PropEval, Me.PropValStart, Me.PropValEnd})
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.LightSteelBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DGV_Properties.DefaultCellStyle = DataGridViewCellStyle1
        Me.DGV_Properties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Properties.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Properties.Name = "DGV_Properties"
        Me.DGV_Properties.RowHeadersVisible = False
        Me.DGV_Properties.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DGV_Properties.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DGV_Properties.ShowCellErrors = False
        Me.DGV_Properties.ShowCellToolTips = False
        Me.DGV_Properties.ShowRowErrors = False
        Me.DGV_Properties.Size = New System.Drawing.Size(477, 211)
        Me.DGV_Properties.TabIndex = 1
        '
        'PropName
        '
        Me.PropName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PropName.DataPropertyName = "PropName"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        Me.PropName.DefaultCellStyle = DataGridViewCellStyle2
        Me.PropName.FillWeight = 20.0!
        Me.PropName.HeaderText = "Eigenschaft"
        Me.PropName.Name = "PropName"
        Me.PropName.ReadOnly = True
        '
        'PropEval
        '
        Me.PropEval.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PropEval.DataPropertyName = "PropEval"
        Me.PropEval.FillWeight = 5.0!
        Me.PropEval.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PropEval.HeaderText = "A"
        Me.PropEval.Name = "PropEval"
        Me.PropEval.ToolTipText = "die Bestimmung, ob eine Eigenschaft gefiltert werden soll oder bei der Filterung " & _
            "nicht berücksichtigt wird"
        '
        'PropValStart
        '
        Me.PropValStart.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PropValStart.DataPropertyName = "PropValStart"
        Me.PropValStart.FillWeight = 30.0!
        Me.PropValStart.HeaderText = "Wert (von)"
        Me.PropValStart.Name = "PropValStart"
        '
        'PropValEnd
        '
        Me.PropValEnd.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.PropValEnd.DataPropertyName = "PropValEnd"
        Me.PropValEnd.FillWeight = 30.0!
        Me.PropValEnd.HeaderText = "Wert (bis)"
        Me.PropValEnd.Name = "PropValEnd"
        '
        'Splitter1
        '
        Me.Splitter1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(0, 211)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(477, 4)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'L_Description
        '
        Me.L_Description.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.L_Description.Location = New System.Drawing.Point(0, 215)
        Me.L_Description.Name = "L_Description"
        Me.L_Description.Size = New System.Drawing.Size(477, 63)
        Me.L_Description.TabIndex = 2
        '
        'F_OOCAttributesFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(479, 344)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PAN_YesNoHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "F_OOCAttributesFilter"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Attributes Filter"
        Me.PAN_YesNoHelp.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.PAN_GrossKleinSchreibung.ResumeLayout(False)
        Me.PAN_Wertebereich.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.DGV_Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_YesNoHelp As System.Windows.Forms.Panel
    Friend WithEvents CMD_Help As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents DGV_Properties As System.Windows.Forms.DataGridView
    Friend WithEvents PropName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PropEval As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents PropValStart As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PropValEnd As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents L_Description As System.Windows.Forms.Label
    Friend WithEvents OPT_FilterBereich As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_FilterEinzelwerte As System.Windows.Forms.RadioButton
    Friend WithEvents PAN_Wertebereich As System.Windows.Forms.Panel
    Friend WithEvents PAN_GrossKleinSchreibung As System.Windows.Forms.Panel
    Friend WithEvents OPT_CaseIgnore As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_CaseUse As System.Windows.Forms.RadioButton

End Class

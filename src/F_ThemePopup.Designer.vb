<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_ThemePopup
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
        Me.DGV_Themes = New System.Windows.Forms.DataGridView()
        Me.ThemeName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ThemeDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DGV_Themes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DGV_Themes
        '
        Me.DGV_Themes.AllowUserToDeleteRows = False
        Me.DGV_Themes.AllowUserToResizeRows = False
        Me.DGV_Themes.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DGV_Themes.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DGV_Themes.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DGV_Themes.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_Themes.ColumnHeadersHeight = 18
        Me.DGV_Themes.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DGV_Themes.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ThemeName, Me.ThemeDescription})
        Me.DGV_Themes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Themes.EnableHeadersVisualStyles = False
        Me.DGV_Themes.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Themes.MultiSelect = False
        Me.DGV_Themes.Name = "DGV_Themes"
        Me.DGV_Themes.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.DGV_Themes.RowHeadersVisible = False
        Me.DGV_Themes.RowHeadersWidth = 20
        Me.DGV_Themes.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DGV_Themes.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.SystemColors.Info
        Me.DGV_Themes.RowTemplate.Height = 18
        Me.DGV_Themes.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DGV_Themes.ShowCellToolTips = False
        Me.DGV_Themes.Size = New System.Drawing.Size(397, 148)
        Me.DGV_Themes.TabIndex = 8
        Me.DGV_Themes.Text = "DataGridView1"
        '
        'ThemeName
        '
        Me.ThemeName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ThemeName.DataPropertyName = "Name"
        Me.ThemeName.FillWeight = 136.3636!
        Me.ThemeName.HeaderText = "Themen-Name"
        Me.ThemeName.Name = "ThemeName"
        Me.ThemeName.ReadOnly = True
        '
        'ThemeDescription
        '
        Me.ThemeDescription.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ThemeDescription.DataPropertyName = "Name2"
        Me.ThemeDescription.FillWeight = 335.7868!
        Me.ThemeDescription.HeaderText = "Beschreibung"
        Me.ThemeDescription.Name = "ThemeDescription"
        Me.ThemeDescription.ReadOnly = True
        '
        'F_ThemePopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(397, 148)
        Me.Controls.Add(Me.DGV_Themes)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "F_ThemePopup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "F_ThemePopup"
        Me.TransparencyKey = System.Drawing.SystemColors.AppWorkspace
        CType(Me.DGV_Themes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV_Themes As System.Windows.Forms.DataGridView
    Friend WithEvents ThemeName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ThemeDescription As System.Windows.Forms.DataGridViewTextBoxColumn
End Class

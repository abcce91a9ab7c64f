<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCAttributes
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_OOCAttributes))
        Me.PAN_ValFrom = New System.Windows.Forms.Panel()
        Me.UC_OOCAttributesFrom = New TORTERIO.OOC.UC_OOCAttributes()
        Me.PAN_HeaderValueSingle = New System.Windows.Forms.Panel()
        Me.CMD_ChangeToValueRangle = New System.Windows.Forms.Button()
        Me.L_HeaderValueSingle = New System.Windows.Forms.Label()
        Me.PAN_HeaderValueRange = New System.Windows.Forms.Panel()
        Me.CMD_ChangeToValueSingle = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.UC_OOCAttributes = New TORTERIO.OOC.UC_OOCAttributes()
        Me.PAN_ValFrom.SuspendLayout()
        Me.PAN_HeaderValueSingle.SuspendLayout()
        Me.PAN_HeaderValueRange.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_ValFrom
        '
        Me.PAN_ValFrom.Controls.Add(Me.UC_OOCAttributesFrom)
        Me.PAN_ValFrom.Dock = System.Windows.Forms.DockStyle.Left
        Me.PAN_ValFrom.Location = New System.Drawing.Point(0, 44)
        Me.PAN_ValFrom.Name = "PAN_ValFrom"
        Me.PAN_ValFrom.Size = New System.Drawing.Size(266, 297)
        Me.PAN_ValFrom.TabIndex = 3
        Me.PAN_ValFrom.Visible = False
        '
        'UC_OOCAttributesFrom
        '
        Me.UC_OOCAttributesFrom.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UC_OOCAttributesFrom.ButtonsShow = False
        Me.UC_OOCAttributesFrom.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCAttributesFrom.ManualAttributes = Nothing
        Me.UC_OOCAttributesFrom.Name = "UC_OOCAttributesFrom"
        Me.UC_OOCAttributesFrom.OOCGeomInfoColl = Nothing
        Me.UC_OOCAttributesFrom.OOCObject = Nothing
        Me.UC_OOCAttributesFrom.SelectedObject = Nothing
        Me.UC_OOCAttributesFrom.SelectedObjects = New Object(-1) {}
        Me.UC_OOCAttributesFrom.ShowReadOnly = False
        Me.UC_OOCAttributesFrom.Size = New System.Drawing.Size(266, 273)
        Me.UC_OOCAttributesFrom.TabIndex = 1
        '
        'PAN_HeaderValueSingle
        '
        Me.PAN_HeaderValueSingle.Controls.Add(Me.CMD_ChangeToValueRangle)
        Me.PAN_HeaderValueSingle.Controls.Add(Me.L_HeaderValueSingle)
        Me.PAN_HeaderValueSingle.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_HeaderValueSingle.Location = New System.Drawing.Point(0, 22)
        Me.PAN_HeaderValueSingle.Name = "PAN_HeaderValueSingle"
        Me.PAN_HeaderValueSingle.Size = New System.Drawing.Size(585, 22)
        Me.PAN_HeaderValueSingle.TabIndex = 4
        '
        'CMD_ChangeToValueRangle
        '
        Me.CMD_ChangeToValueRangle.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ChangeToValueRangle.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ChangeToValueRangle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ChangeToValueRangle.Location = New System.Drawing.Point(0, 0)
        Me.CMD_ChangeToValueRangle.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_ChangeToValueRangle.Name = "CMD_ChangeToValueRangle"
        Me.CMD_ChangeToValueRangle.Size = New System.Drawing.Size(472, 22)
        Me.CMD_ChangeToValueRangle.TabIndex = 3
        Me.CMD_ChangeToValueRangle.Text = "==> Wertbereich"
        Me.CMD_ChangeToValueRangle.UseVisualStyleBackColor = True
        '
        'L_HeaderValueSingle
        '
        Me.L_HeaderValueSingle.Dock = System.Windows.Forms.DockStyle.Right
        Me.L_HeaderValueSingle.Location = New System.Drawing.Point(476, 0)
        Me.L_HeaderValueSingle.Name = "L_HeaderValueSingle"
        Me.L_HeaderValueSingle.Size = New System.Drawing.Size(109, 22)
        Me.L_HeaderValueSingle.TabIndex = 0
        Me.L_HeaderValueSingle.Text = "Wert ist gleich:"
        Me.L_HeaderValueSingle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PAN_HeaderValueRange
        '
        Me.PAN_HeaderValueRange.Controls.Add(Me.CMD_ChangeToValueSingle)
        Me.PAN_HeaderValueRange.Controls.Add(Me.Label3)
        Me.PAN_HeaderValueRange.Controls.Add(Me.Label4)
        Me.PAN_HeaderValueRange.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_HeaderValueRange.Location = New System.Drawing.Point(0, 0)
        Me.PAN_HeaderValueRange.Name = "PAN_HeaderValueRange"
        Me.PAN_HeaderValueRange.Size = New System.Drawing.Size(585, 22)
        Me.PAN_HeaderValueRange.TabIndex = 5
        '
        'CMD_ChangeToValueSingle
        '
        Me.CMD_ChangeToValueSingle.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ChangeToValueSingle.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ChangeToValueSingle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ChangeToValueSingle.Location = New System.Drawing.Point(131, 0)
        Me.CMD_ChangeToValueSingle.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_ChangeToValueSingle.Name = "CMD_ChangeToValueSingle"
        Me.CMD_ChangeToValueSingle.Size = New System.Drawing.Size(341, 22)
        Me.CMD_ChangeToValueSingle.TabIndex = 2
        Me.CMD_ChangeToValueSingle.Text = "==> Einzelwert"
        Me.CMD_ChangeToValueSingle.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Right
        Me.Label3.Location = New System.Drawing.Point(479, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 22)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Wertebereich bis:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label4.Location = New System.Drawing.Point(0, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(113, 22)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Wertebereich von:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UC_OOCAttributes
        '
        Me.UC_OOCAttributes.ButtonsShow = True
        Me.UC_OOCAttributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCAttributes.Location = New System.Drawing.Point(266, 44)
        Me.UC_OOCAttributes.ManualAttributes = Nothing
        Me.UC_OOCAttributes.MinimumSize = New System.Drawing.Size(190, 180)
        Me.UC_OOCAttributes.Name = "UC_OOCAttributes"
        Me.UC_OOCAttributes.OOCGeomInfoColl = Nothing
        Me.UC_OOCAttributes.OOCObject = Nothing
        Me.UC_OOCAttributes.SelectedObject = Nothing
        Me.UC_OOCAttributes.SelectedObjects = New Object(-1) {}
        Me.UC_OOCAttributes.ShowReadOnly = False
        Me.UC_OOCAttributes.Size = New System.Drawing.Size(319, 297)
        Me.UC_OOCAttributes.TabIndex = 0
        '
        'F_OOCAttributes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(585, 341)
        Me.Controls.Add(Me.UC_OOCAttributes)
        Me.Controls.Add(Me.PAN_ValFrom)
        Me.Controls.Add(Me.PAN_HeaderValueSingle)
        Me.Controls.Add(Me.PAN_HeaderValueRange)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "F_OOCAttributes"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC-Attribute"
        Me.PAN_ValFrom.ResumeLayout(False)
        Me.PAN_HeaderValueSingle.ResumeLayout(False)
        Me.PAN_HeaderValueRange.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents UC_OOCAttributes As UC_OOCAttributes
    Friend WithEvents UC_OOCAttributesFrom As UC_OOCAttributes
    Friend WithEvents PAN_ValFrom As System.Windows.Forms.Panel
    Friend WithEvents PAN_HeaderValueSingle As System.Windows.Forms.Panel
    Friend WithEvents L_HeaderValueSingle As System.Windows.Forms.Label
    Friend WithEvents PAN_HeaderValueRange As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CMD_ChangeToValueRangle As System.Windows.Forms.Button
    Friend WithEvents CMD_ChangeToValueSingle As System.Windows.Forms.Button
End Class

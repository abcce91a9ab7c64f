<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UC_OOCAttributes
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
        Me.PAN_YesNoHelp = New System.Windows.Forms.Panel
        Me.CMD_Help = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.PAN_Main = New System.Windows.Forms.Panel
        Me.CMD_getDataFromExistingObject = New System.Windows.Forms.Button
        Me.PG_Attributes = New System.Windows.Forms.PropertyGrid
        Me.PAN_YesNoHelp.SuspendLayout()
        Me.PAN_Main.SuspendLayout()
        Me.SuspendLayout()
        '
        'PAN_YesNoHelp
        '
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Help)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Cancel)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_OK)
        Me.PAN_YesNoHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_YesNoHelp.Location = New System.Drawing.Point(0, 296)
        Me.PAN_YesNoHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_YesNoHelp.Name = "PAN_YesNoHelp"
        Me.PAN_YesNoHelp.Size = New System.Drawing.Size(482, 24)
        Me.PAN_YesNoHelp.TabIndex = 0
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
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(125, 2)
        Me.CMD_OK.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(356, 22)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'PAN_Main
        '
        Me.PAN_Main.Controls.Add(Me.CMD_getDataFromExistingObject)
        Me.PAN_Main.Controls.Add(Me.PG_Attributes)
        Me.PAN_Main.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_Main.Location = New System.Drawing.Point(0, 0)
        Me.PAN_Main.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_Main.Name = "PAN_Main"
        Me.PAN_Main.Size = New System.Drawing.Size(482, 296)
        Me.PAN_Main.TabIndex = 1
        '
        'CMD_getDataFromExistingObject
        '
        Me.CMD_getDataFromExistingObject.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_getDataFromExistingObject.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_getDataFromExistingObject.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_getDataFromExistingObject.Location = New System.Drawing.Point(426, 273)
        Me.CMD_getDataFromExistingObject.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_getDataFromExistingObject.Name = "CMD_getDataFromExistingObject"
        Me.CMD_getDataFromExistingObject.Size = New System.Drawing.Size(55, 22)
        Me.CMD_getDataFromExistingObject.TabIndex = 3
        Me.CMD_getDataFromExistingObject.Text = "Sel.Obj."
        Me.CMD_getDataFromExistingObject.UseVisualStyleBackColor = True
        Me.CMD_getDataFromExistingObject.Visible = False
        '
        'PG_Attributes
        '
        Me.PG_Attributes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_Attributes.Location = New System.Drawing.Point(0, 0)
        Me.PG_Attributes.Name = "PG_Attributes"
        Me.PG_Attributes.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PG_Attributes.Size = New System.Drawing.Size(482, 296)
        Me.PG_Attributes.TabIndex = 0
        Me.PG_Attributes.ToolbarVisible = False
        '
        'UC_OOCAttributes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PAN_Main)
        Me.Controls.Add(Me.PAN_YesNoHelp)
        Me.MinimumSize = New System.Drawing.Size(190, 180)
        Me.Name = "UC_OOCAttributes"
        Me.Size = New System.Drawing.Size(482, 320)
        Me.PAN_YesNoHelp.ResumeLayout(False)
        Me.PAN_Main.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PAN_YesNoHelp As System.Windows.Forms.Panel
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Help As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents PAN_Main As System.Windows.Forms.Panel
    Friend WithEvents PG_Attributes As System.Windows.Forms.PropertyGrid
    Friend WithEvents CMD_getDataFromExistingObject As System.Windows.Forms.Button

End Class

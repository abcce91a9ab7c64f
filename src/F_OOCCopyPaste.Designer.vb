<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCCopyPaste
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_OOCCopyPaste))
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.TXT_PasteTemplateFullFileName = New System.Windows.Forms.TextBox
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.COMB_PasteDestination = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.L_ObjCountDisplay = New System.Windows.Forms.Label
        Me.Label01 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.PAN_YesNoHelp = New System.Windows.Forms.Panel
        Me.CMD_Help = New System.Windows.Forms.Button
        Me.CMD_Cancel = New System.Windows.Forms.Button
        Me.CMD_OK = New System.Windows.Forms.Button
        Me.TT_Main = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.Panel4 = New System.Windows.Forms.Panel
        Me.CHK_GeomTrim_Polygon = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.CHK_GeomTrim_Lines = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.CHK_GeomTrim_Points = New System.Windows.Forms.CheckBox
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.PAN_YesNoHelp.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.TXT_PasteTemplateFullFileName)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.L_ObjCountDisplay)
        Me.Panel1.Controls.Add(Me.Label01)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(367, 82)
        Me.Panel1.TabIndex = 0
        '
        'TXT_PasteTemplateFullFileName
        '
        Me.TXT_PasteTemplateFullFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_PasteTemplateFullFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_PasteTemplateFullFileName.Location = New System.Drawing.Point(103, 58)
        Me.TXT_PasteTemplateFullFileName.Name = "TXT_PasteTemplateFullFileName"
        Me.TXT_PasteTemplateFullFileName.Size = New System.Drawing.Size(260, 20)
        Me.TXT_PasteTemplateFullFileName.TabIndex = 14
        Me.TT_Main.SetToolTip(Me.TXT_PasteTemplateFullFileName, "Vorlagenzeichnung, die für die Erstellung neuer Zeichnung(en) je" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Bereichsgrenze verwendet wird.")
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.COMB_PasteDestination)
        Me.Panel2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Panel2.Location = New System.Drawing.Point(103, 36)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(1)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(260, 21)
        Me.Panel2.TabIndex = 12
        '
        'COMB_PasteDestination
        '
        Me.COMB_PasteDestination.Dock = System.Windows.Forms.DockStyle.Fill
        Me.COMB_PasteDestination.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.COMB_PasteDestination.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.COMB_PasteDestination.FormattingEnabled = True
        Me.COMB_PasteDestination.IntegralHeight = False
        Me.COMB_PasteDestination.ItemHeight = 13
        Me.COMB_PasteDestination.Items.AddRange(New Object() {"neue Zeichnungen erstellen"})
        Me.COMB_PasteDestination.Location = New System.Drawing.Point(0, 0)
        Me.COMB_PasteDestination.Margin = New System.Windows.Forms.Padding(0)
        Me.COMB_PasteDestination.MaxDropDownItems = 10
        Me.COMB_PasteDestination.Name = "COMB_PasteDestination"
        Me.COMB_PasteDestination.Size = New System.Drawing.Size(258, 21)
        Me.COMB_PasteDestination.TabIndex = 0
        Me.TT_Main.SetToolTip(Me.COMB_PasteDestination, resources.GetString("COMB_PasteDestination.ToolTip"))
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(2, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(106, 16)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Ziel(e) der Kopie(n):"
        '
        'L_ObjCountDisplay
        '
        Me.L_ObjCountDisplay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.L_ObjCountDisplay.Location = New System.Drawing.Point(2, 21)
        Me.L_ObjCountDisplay.Name = "L_ObjCountDisplay"
        Me.L_ObjCountDisplay.Size = New System.Drawing.Size(361, 16)
        Me.L_ObjCountDisplay.TabIndex = 11
        Me.L_ObjCountDisplay.Text = "_"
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
        Me.Label01.Size = New System.Drawing.Size(365, 18)
        Me.Label01.TabIndex = 10
        Me.Label01.Text = "Einstellung Kopie-Ziel"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(2, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 16)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Vorlagenzeichnung:"
        '
        'PAN_YesNoHelp
        '
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Help)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_Cancel)
        Me.PAN_YesNoHelp.Controls.Add(Me.CMD_OK)
        Me.PAN_YesNoHelp.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_YesNoHelp.Location = New System.Drawing.Point(0, 136)
        Me.PAN_YesNoHelp.Margin = New System.Windows.Forms.Padding(0)
        Me.PAN_YesNoHelp.Name = "PAN_YesNoHelp"
        Me.PAN_YesNoHelp.Size = New System.Drawing.Size(367, 24)
        Me.PAN_YesNoHelp.TabIndex = 2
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
        Me.CMD_OK.Size = New System.Drawing.Size(241, 22)
        Me.CMD_OK.TabIndex = 0
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 82)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(367, 3)
        Me.Panel3.TabIndex = 3
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel4.Controls.Add(Me.CHK_GeomTrim_Polygon)
        Me.Panel4.Controls.Add(Me.Label3)
        Me.Panel4.Controls.Add(Me.CHK_GeomTrim_Lines)
        Me.Panel4.Controls.Add(Me.Label4)
        Me.Panel4.Controls.Add(Me.CHK_GeomTrim_Points)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(0, 85)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(367, 51)
        Me.Panel4.TabIndex = 4
        '
        'CHK_GeomTrim_Polygon
        '
        Me.CHK_GeomTrim_Polygon.Checked = True
        Me.CHK_GeomTrim_Polygon.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_GeomTrim_Polygon.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_GeomTrim_Polygon.Location = New System.Drawing.Point(128, 18)
        Me.CHK_GeomTrim_Polygon.Name = "CHK_GeomTrim_Polygon"
        Me.CHK_GeomTrim_Polygon.Size = New System.Drawing.Size(160, 18)
        Me.CHK_GeomTrim_Polygon.TabIndex = 12
        Me.CHK_GeomTrim_Polygon.Text = "Polygone (Flächen)"
        Me.CHK_GeomTrim_Polygon.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label3.Location = New System.Drawing.Point(0, 0)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(365, 18)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Geometriebarbeitung"
        '
        'CHK_GeomTrim_Lines
        '
        Me.CHK_GeomTrim_Lines.Enabled = False
        Me.CHK_GeomTrim_Lines.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_GeomTrim_Lines.Location = New System.Drawing.Point(128, 33)
        Me.CHK_GeomTrim_Lines.Name = "CHK_GeomTrim_Lines"
        Me.CHK_GeomTrim_Lines.Size = New System.Drawing.Size(160, 18)
        Me.CHK_GeomTrim_Lines.TabIndex = 15
        Me.CHK_GeomTrim_Lines.Text = "Linien"
        Me.CHK_GeomTrim_Lines.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(2, 21)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 30)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Stutzen an/Löschen ausserhalb Grenze:"
        '
        'CHK_GeomTrim_Points
        '
        Me.CHK_GeomTrim_Points.Checked = True
        Me.CHK_GeomTrim_Points.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_GeomTrim_Points.Enabled = False
        Me.CHK_GeomTrim_Points.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_GeomTrim_Points.Location = New System.Drawing.Point(128, 48)
        Me.CHK_GeomTrim_Points.Name = "CHK_GeomTrim_Points"
        Me.CHK_GeomTrim_Points.Size = New System.Drawing.Size(160, 18)
        Me.CHK_GeomTrim_Points.TabIndex = 16
        Me.CHK_GeomTrim_Points.Text = "Punkte"
        Me.CHK_GeomTrim_Points.UseVisualStyleBackColor = True
        '
        'F_OOCCopyPaste
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(367, 160)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.PAN_YesNoHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximumSize = New System.Drawing.Size(900, 199)
        Me.MinimumSize = New System.Drawing.Size(300, 199)
        Me.Name = "F_OOCCopyPaste"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "OOC CopyPaste"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.PAN_YesNoHelp.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PAN_YesNoHelp As System.Windows.Forms.Panel
    Friend WithEvents CMD_Help As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents Label01 As System.Windows.Forms.Label
    Friend WithEvents L_ObjCountDisplay As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents COMB_PasteDestination As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TT_Main As System.Windows.Forms.ToolTip
    Friend WithEvents TXT_PasteTemplateFullFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CHK_GeomTrim_Lines As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_GeomTrim_Polygon As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CHK_GeomTrim_Points As System.Windows.Forms.CheckBox
End Class

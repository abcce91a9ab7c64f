<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCExportMehrgeschossWidmungen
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
        Me.components = New System.ComponentModel.Container()
        Me.TXT_TemplateFile = New System.Windows.Forms.TextBox()
        Me.TXT_TemplateLayout = New System.Windows.Forms.TextBox()
        Me.TXT_TemplateBlockName_GeschossBlatt = New System.Windows.Forms.TextBox()
        Me.TXT_DestDirName = New System.Windows.Forms.TextBox()
        Me.TXT_FileNamePrefix = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.L_DestDirName = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CMD_OK = New System.Windows.Forms.Button()
        Me.CMD_Cancel = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'TXT_TemplateFile
        '
        Me.TXT_TemplateFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_TemplateFile.Location = New System.Drawing.Point(108, 6)
        Me.TXT_TemplateFile.Name = "TXT_TemplateFile"
        Me.TXT_TemplateFile.Size = New System.Drawing.Size(558, 20)
        Me.TXT_TemplateFile.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.TXT_TemplateFile, "DWG mit Layout, welches für die mehrgeschoß-Widmungen verwendet werden soll (Pfad" & _
        " und Dateiname)")
        '
        'TXT_TemplateLayout
        '
        Me.TXT_TemplateLayout.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateLayout.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_TemplateLayout.Location = New System.Drawing.Point(108, 28)
        Me.TXT_TemplateLayout.Name = "TXT_TemplateLayout"
        Me.TXT_TemplateLayout.Size = New System.Drawing.Size(558, 20)
        Me.TXT_TemplateLayout.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.TXT_TemplateLayout, "Name des Layouts (muss in der Zeichnungsvorlage existieren), welches " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "für den Export zu ver" & _
        "wenden ist.")
        '
        'TXT_TemplateBlockName_GeschossBlatt
        '
        Me.TXT_TemplateBlockName_GeschossBlatt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateBlockName_GeschossBlatt.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_TemplateBlockName_GeschossBlatt.Location = New System.Drawing.Point(108, 50)
        Me.TXT_TemplateBlockName_GeschossBlatt.Name = "TXT_TemplateBlockName_GeschossBlatt"
        Me.TXT_TemplateBlockName_GeschossBlatt.Size = New System.Drawing.Size(558, 20)
        Me.TXT_TemplateBlockName_GeschossBlatt.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.TXT_TemplateBlockName_GeschossBlatt, "Name des Blocks, der je Geschoß ein A4-Blatt erstellt, muss in" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Vorlagezeichnung vorhanden sein u" & _
        "nd ein Ansichtsfenster ent-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "halten, welches die richtigen Einstellungen (Maßstab" & _
        ", etc.)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "gesetzt hat.")
        '
        'TXT_DestDirName
        '
        Me.TXT_DestDirName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_DestDirName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DestDirName.Location = New System.Drawing.Point(108, 72)
        Me.TXT_DestDirName.Name = "TXT_DestDirName"
        Me.TXT_DestDirName.Size = New System.Drawing.Size(558, 20)
        Me.TXT_DestDirName.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.TXT_DestDirName, "Verzeichnis, in welches die DWG-Dateien exportiert werden.")
        '
        'TXT_FileNamePrefix
        '
        Me.TXT_FileNamePrefix.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_FileNamePrefix.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_FileNamePrefix.Location = New System.Drawing.Point(108, 94)
        Me.TXT_FileNamePrefix.Name = "TXT_FileNamePrefix"
        Me.TXT_FileNamePrefix.Size = New System.Drawing.Size(558, 20)
        Me.TXT_FileNamePrefix.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.TXT_FileNamePrefix, "Prefix für Dateiname, wie die zu exportierenden Zeichnungen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "beginnen sollen, am Ende wird Z_" & _
        "INDEX hintenangestellt.")
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(5, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(124, 20)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Zeichnungsvorlage:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(5, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 20)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Layout:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(5, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(124, 20)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Block/Geschoß:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'L_DestDirName
        '
        Me.L_DestDirName.Location = New System.Drawing.Point(5, 72)
        Me.L_DestDirName.Name = "L_DestDirName"
        Me.L_DestDirName.Size = New System.Drawing.Size(124, 20)
        Me.L_DestDirName.TabIndex = 9
        Me.L_DestDirName.Text = "Zielverzeichnis:"
        Me.L_DestDirName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.L_DestDirName, "Verzeichnis, in welches die DWG-Dateien exportiert werden.")
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(5, 94)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(124, 20)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Dateiname-Präfix:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CMD_OK
        '
        Me.CMD_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CMD_OK.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDarkDark
        Me.CMD_OK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightSkyBlue
        Me.CMD_OK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightSkyBlue
        Me.CMD_OK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_OK.Location = New System.Drawing.Point(552, 118)
        Me.CMD_OK.Name = "CMD_OK"
        Me.CMD_OK.Size = New System.Drawing.Size(114, 23)
        Me.CMD_OK.TabIndex = 12
        Me.CMD_OK.Text = "OK"
        Me.CMD_OK.UseVisualStyleBackColor = True
        '
        'CMD_Cancel
        '
        Me.CMD_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CMD_Cancel.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlDarkDark
        Me.CMD_Cancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.LightSkyBlue
        Me.CMD_Cancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.LightSkyBlue
        Me.CMD_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_Cancel.Location = New System.Drawing.Point(432, 118)
        Me.CMD_Cancel.Name = "CMD_Cancel"
        Me.CMD_Cancel.Size = New System.Drawing.Size(114, 23)
        Me.CMD_Cancel.TabIndex = 13
        Me.CMD_Cancel.Text = "Cancel"
        Me.CMD_Cancel.UseVisualStyleBackColor = True
        '
        'F_OOCExportMehrgeschossWidmungen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(669, 144)
        Me.Controls.Add(Me.TXT_FileNamePrefix)
        Me.Controls.Add(Me.TXT_DestDirName)
        Me.Controls.Add(Me.TXT_TemplateBlockName_GeschossBlatt)
        Me.Controls.Add(Me.TXT_TemplateFile)
        Me.Controls.Add(Me.CMD_Cancel)
        Me.Controls.Add(Me.CMD_OK)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.L_DestDirName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TXT_TemplateLayout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "F_OOCExportMehrgeschossWidmungen"
        Me.Text = "F_OOCExportMehrgeschossWidmungen"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TXT_TemplateFile As System.Windows.Forms.TextBox
    Friend WithEvents TXT_TemplateLayout As System.Windows.Forms.TextBox
    Friend WithEvents TXT_TemplateBlockName_GeschossBlatt As System.Windows.Forms.TextBox
    Friend WithEvents TXT_DestDirName As System.Windows.Forms.TextBox
    Friend WithEvents TXT_FileNamePrefix As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents L_DestDirName As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CMD_OK As System.Windows.Forms.Button
    Friend WithEvents CMD_Cancel As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class

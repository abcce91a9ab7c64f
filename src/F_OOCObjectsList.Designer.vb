<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class F_OOCObjectsList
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
        Me.DG_OOCObjects = New System.Windows.Forms.DataGridView()
        CType(Me.DG_OOCObjects, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DG_OOCObjects
        '
        Me.DG_OOCObjects.AllowUserToAddRows = False
        Me.DG_OOCObjects.AllowUserToDeleteRows = False
        Me.DG_OOCObjects.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DG_OOCObjects.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DG_OOCObjects.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DG_OOCObjects.Location = New System.Drawing.Point(1, 1)
        Me.DG_OOCObjects.MultiSelect = False
        Me.DG_OOCObjects.Name = "DG_OOCObjects"
        Me.DG_OOCObjects.ReadOnly = True
        Me.DG_OOCObjects.RowHeadersVisible = False
        Me.DG_OOCObjects.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DG_OOCObjects.Size = New System.Drawing.Size(530, 446)
        Me.DG_OOCObjects.TabIndex = 0
        '
        'F_OOCObjectsList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(531, 447)
        Me.Controls.Add(Me.DG_OOCObjects)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "F_OOCObjectsList"
        Me.ShowInTaskbar = False
        Me.Text = "OOCObjects-List"
        CType(Me.DG_OOCObjects, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DG_OOCObjects As System.Windows.Forms.DataGridView
End Class

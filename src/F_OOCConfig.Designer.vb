<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class F_OOCConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.UC_OOCConfig = New UC_OOCConfig()
        Me.SuspendLayout()
        '
        'UC_OOCConfig
        '
        Me.UC_OOCConfig.ConfigData = Nothing
        Me.UC_OOCConfig.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UC_OOCConfig.Location = New System.Drawing.Point(0, 0)
        Me.UC_OOCConfig.Margin = New System.Windows.Forms.Padding(0)
        Me.UC_OOCConfig.Name = "UC_OOCConfig"
        Me.UC_OOCConfig.Size = New System.Drawing.Size(1774, 723)
        Me.UC_OOCConfig.TabIndex = 0
        '
        'F_OOCConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1774, 723)
        Me.Controls.Add(Me.UC_OOCConfig)
        Me.MinimumSize = New System.Drawing.Size(500, 250)
        Me.Name = "F_OOCConfig"
        Me.ShowInTaskbar = False
        Me.Text = "OOCConfig"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UC_OOCConfig As UC_OOCConfig
End Class

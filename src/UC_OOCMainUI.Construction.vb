' Constructs and tears down the UC_OOCMainUI user control, and holds its config file name,
' previous size, tooltip flag and tree-coloring flag.
Imports TORTERIO.OOC.OOCConfig
Imports OOCKernel
Imports TORTERIO.Kernel
Imports TORTERIO.Tools.Kernel

Partial Public Class UC_OOCMainUI
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer

    '-----------------------------------
    'Fields
    Private pConfigFileName As String = ""
    Private tPrevSize As New System.Drawing.Size(0, 0)
    Private pShowToolTips As Boolean = True
    '-----------------------------------

    Private pTreeNodesAreColored As Boolean = False

    ''' <summary>
    ''' InitializeComponent creates the designer-built child controls, so it must run before
    ''' anything touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose, not from the finalizer path
        ' where disposing is False.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

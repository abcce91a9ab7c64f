' Moves five export options (destination folder, file name prefix, per-floor block name, template
' file and template layout) between the text boxes and the application settings: loading fills the
' boxes, and OK writes them back and saves them.
Imports System.Windows.Forms
Public Class F_OOCExportMehrgeschossWidmungen

    ''' <summary>
    ''' Runs when the form loads, so each box starts with its current setting value.
    ''' </summary>
    Private Sub F_OOCExportMehrgeschossWidmungen_Load(ByVal sender As System.Object, _
                                                      ByVal e As System.EventArgs) Handles MyBase.Load

        Me.TXT_DestDirName.Text = My.Settings.mehrGeschossToLayout_DestDirName
        Me.TXT_FileNamePrefix.Text = My.Settings.mehrGeschossToLayout_DestFileNamePrefix
        Me.TXT_TemplateBlockName_GeschossBlatt.Text = My.Settings.mehrGeschossToLayout_TemplateBlockName_GeschossBlatt
        Me.TXT_TemplateFile.Text = My.Settings.mehrGeschossToLayout_TemplateFile
        Me.TXT_TemplateLayout.Text = My.Settings.mehrGeschossToLayout_TemplateLayout

    End Sub

    Private Sub CMD_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_OK.Click

        ' The text is copied without checks, so an empty box stores an empty setting.
        My.Settings.mehrGeschossToLayout_DestDirName = Me.TXT_DestDirName.Text
        My.Settings.mehrGeschossToLayout_DestFileNamePrefix = Me.TXT_FileNamePrefix.Text
        My.Settings.mehrGeschossToLayout_TemplateBlockName_GeschossBlatt = Me.TXT_TemplateBlockName_GeschossBlatt.Text
        My.Settings.mehrGeschossToLayout_TemplateFile = Me.TXT_TemplateFile.Text
        My.Settings.mehrGeschossToLayout_TemplateLayout = Me.TXT_TemplateLayout.Text
        ' Save persists the five assignments beyond the current session.
        My.Settings.Save()

    End Sub

End Class

Partial Public Class UC_OOCDrawing

    ''' <summary>
    ''' Regenerate or delete the display of the display representations selected in the grid, next
    ''' to SICHERN/Abbruch (CMD_DrawingDispRep_Create_Click/_Delete_Click).
    ''' </summary>
    Friend WithEvents CMD_DrawingDispRep_Create As New Button With {.Text = "Regen.", .Dock = DockStyle.Right, .Width = 60, .FlatStyle = FlatStyle.Flat}
    Friend WithEvents CMD_DrawingDispRep_Delete As New Button With {.Text = "Löschen", .Dock = DockStyle.Right, .Width = 60, .FlatStyle = FlatStyle.Flat}

    Private Sub UC_OOCDrawing_AddDispRepButtons(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PAN_DrawingDispRep_CancelSave.Controls.AddRange(New Control() {CMD_DrawingDispRep_Create, CMD_DrawingDispRep_Delete})
    End Sub

End Class

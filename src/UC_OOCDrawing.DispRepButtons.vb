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

    ''' <summary>Mono's combo cell commits the name picked from the drop-down, not its ValueMember ("aktiv" raises DataError, a scale's text would land in M2): the pick's SelectedValue goes into the cell instead and the edit ends.</summary>
    Private Sub DGV_DrawingDispRep_ComboPicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles DGV_DrawingDispRep.DataError, DGV_DrawingDispRep.CellValidating
        If TypeOf DGV_DrawingDispRep.EditingControl Is ComboBox Then
            DGV_DrawingDispRep.CurrentCell.Value = CType(DGV_DrawingDispRep.EditingControl, ComboBox).SelectedValue
            DGV_DrawingDispRep.CancelEdit()
            e.Cancel = True
        End If
    End Sub

End Class

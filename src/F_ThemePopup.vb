''' <summary>
''' Shows a modal popup of themes from a Collection at a given screen point and records the theme
''' the user clicks. myShow binds the collection and blocks in ShowDialog. A cell click stores that
''' row's bound item and closes with OK, Escape clears it and closes with Cancel, and the caller
''' then reads ThemeSelected.
''' </summary>
Public Class F_ThemePopup
    Public Sub myShow(ByRef ThemeColl As Collection, ByVal ScreenX As Integer, ByVal ScreenY As Integer)
        ' Any error while binding or showing is swallowed. A Nothing or empty collection shows no
        ' dialog at all.
        On Error Resume Next
        If ThemeColl IsNot Nothing AndAlso ThemeColl.Count > 0 Then
            Me.DGV_Themes.AutoGenerateColumns = False
            Me.DGV_Themes.DataSource = ThemeColl
            Me.Location = New Drawing.Point(ScreenX, ScreenY)
            Me.ShowDialog()
        Else
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' myShow does not reset this field, so it keeps the last value until a click or Escape changes
    ''' it.
    ''' </summary>
    Private pThemeSelected As OOCAcad.LstItemTheme
    Public ReadOnly Property ThemeSelected() As OOCAcad.LstItemTheme
        Get
            Return pThemeSelected
        End Get
    End Property
    Private Sub DGV_Themes_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_Themes.CellClick
        On Error Resume Next
        If e.RowIndex >= 0 Then
            Me.pThemeSelected = Me.DGV_Themes.Rows(e.RowIndex).DataBoundItem
            ' The DialogResult ends the modal dialog (under Mono, Hide alone leaves the palettes disabled).
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        End If
        On Error GoTo 0
    End Sub

    Private Sub F_ThemePopup_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        If e.KeyChar = ChrW(Keys.Escape) Then
            Me.pThemeSelected = Nothing
            Me.DialogResult = DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    Private Sub DGV_Themes_RowEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Themes.CellMouseEnter
        ' Clearing the selection removes the grid's own highlight so that only the hovered cell's
        ' tint shows. Only that one cell is tinted, not the whole row.
        Me.DGV_Themes.ClearSelection()
        If e.RowIndex >= 0 Then
            Me.DGV_Themes.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = Drawing.Color.LightSteelBlue
        End If
    End Sub

    Private Sub DGV_Themes_RowLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DGV_Themes.CellMouseLeave
        Me.DGV_Themes.ClearSelection()
        If e.RowIndex >= 0 Then
            ' Color.Empty removes the cell's own colour, so the cell falls back to the grid's
            ' default style.
            Me.DGV_Themes.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = Drawing.Color.Empty
        End If
    End Sub
End Class

''' <summary>
''' Shape exchange dialog: folder and shape files (or the loaded shapes), the exchange display
''' representation and the options. Open dialog for the import, save dialog for the export.
''' </summary>
Public Class F_Exchange_ShapeTORTERIO
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared by every dialog instance: the constructor starts each new dialog in this folder, and
    ''' only a successful checkSettings in folder mode updates it, so a cancelled or invalid dialog
    ''' leaves the previous folder in place.
    ''' </summary>
    Private Shared pLastDir As String = ""

    ''' <summary>
    ''' Declared WithEvents so that TextChanged refills the shape list every time the folder text
    ''' changes, whether the user types it or SourceDir is set.
    ''' </summary>
    Private WithEvents TXT_SourceDir As New TextBox With {.Width = 330}
    Private WithEvents CMD_SourceDir As New Button With {.Text = "...", .Width = 30}
    ''' <summary>
    ''' Holds plain strings: names without extension when filled from a folder, the given paths when
    ''' filled from loaded shapes; ShpNames casts the checked items back to String.
    ''' </summary>
    Private LST_ShpNames As New CheckedListBox With {.Width = 370, .Height = 150, .CheckOnClick = True}
    ''' <summary>
    ''' DropDownList allows only listed names to be chosen, so DispRepName is empty only when
    ''' nothing is selected.
    ''' </summary>
    Private COMB_DispRep As New ComboBox With {.Width = 370, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private CHK_Dissolve As New CheckBox With {.Text = "Flächen vor Export vereinigen", .AutoSize = True}
    Private CHK_DissolveIslands As New CheckBox With {.Text = "Inseln vor Export auflösen", .AutoSize = True, .Checked = True}
    Private CHK_Overwrite As New CheckBox With {.Text = "Vorhandene Dateien überschreiben", .AutoSize = True}
    Private PAN_Dir As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
    Private L_ShpNames As New Label With {.Text = "Shape-Dateien:", .AutoSize = True}
    ''' <summary>
    ''' Both flags start True, so the constructor's SourceDir assignment already lists the folder's
    ''' shapes as in the open dialog; setToSaveDialog changes them afterwards.
    ''' </summary>
    Private pFolderMode As Boolean = True
    Private pShapeList As Boolean = True

    Public Sub New()
        Dim CMD_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim CMD_Cancel As New Button With {.Text = "Abbruch", .DialogResult = DialogResult.Cancel}
        Dim PAN_Buttons As New FlowLayoutPanel With {.AutoSize = True}
        PAN_Buttons.Controls.AddRange({CMD_OK, CMD_Cancel})
        PAN_Dir.Controls.AddRange({TXT_SourceDir, CMD_SourceDir})
        Dim PAN_Main As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(8)}
        PAN_Main.Controls.AddRange({New Label With {.Text = "Verzeichnis:", .AutoSize = True}, PAN_Dir,
                                    L_ShpNames, LST_ShpNames,
                                    New Label With {.Text = "Darstellung:", .AutoSize = True}, COMB_DispRep,
                                    CHK_Dissolve, CHK_DissolveIslands, CHK_Overwrite, PAN_Buttons})
        Controls.Add(PAN_Main)
        AcceptButton = CMD_OK
        CancelButton = CMD_Cancel
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(400, 420)
        ' Runs last, after the controls exist, because setting the text raises TextChanged, which
        ' fills LST_ShpNames from this folder.
        SourceDir = pLastDir
    End Sub

    ''' <summary>Import: shape files of a folder, no export options.</summary>
    Public Sub setToOpenDialog()
        Text = "OoC - Shape-Import"
        ' pShapeList is left at its constructor value True, so the import both lists and requires
        ' at least one checked shape.
        pFolderMode = True
        PAN_Dir.Visible = True
        CHK_Dissolve.Visible = False
        CHK_DissolveIslands.Visible = False
        CHK_Overwrite.Visible = False
    End Sub

    ''' <summary>
    ''' Export: into a folder (the shapes follow from the display representation), or (LoadedShapes
    ''' given) to the checked loaded shapes with the dissolve options.
    ''' </summary>
    Public Sub setToSaveDialog(ByVal LoadedShapes As Collection)
        Text = "OoC - Shape-Export"
        ' Nothing selects folder export (folder and overwrite option, no list); a collection
        ' selects loaded-shape export (checked list and dissolve options, no folder).
        pFolderMode = LoadedShapes Is Nothing
        pShapeList = Not pFolderMode
        PAN_Dir.Visible = pFolderMode
        CHK_Overwrite.Visible = pFolderMode
        CHK_Dissolve.Visible = Not pFolderMode
        CHK_DissolveIslands.Visible = Not pFolderMode
        L_ShpNames.Visible = pShapeList
        LST_ShpNames.Visible = pShapeList
        If Not pFolderMode Then
            ' Every loaded shape starts checked, and its path is listed exactly as given.
            LST_ShpNames.Items.Clear()
            For Each ShpPath As String In LoadedShapes
                LST_ShpNames.Items.Add(ShpPath, True)
            Next
        End If
    End Sub

    ''' <summary>The display representations to choose from: those for exchange (all when none is).</summary>
    Public Sub setOOCConfig(ByRef DispRepColl As Collection)
        COMB_DispRep.Items.Clear()
        If DispRepColl Is Nothing Then Exit Sub
        For Each DispRep As OOCConfig.OOCConfigData.OOCDispRep In DispRepColl
            If DispRep.IsForExchange Then COMB_DispRep.Items.Add(DispRep.Name)
        Next
        ' Fallback when no representation is flagged for exchange: with three representations and
        ' none flagged, all three are listed; with one flagged, only that one is.
        If COMB_DispRep.Items.Count = 0 Then
            For Each DispRep As OOCConfig.OOCConfigData.OOCDispRep In DispRepColl
                COMB_DispRep.Items.Add(DispRep.Name)
            Next
        End If
        ' Preselects the first entry so that checkSettings passes the representation test without
        ' user input.
        If COMB_DispRep.Items.Count > 0 Then COMB_DispRep.SelectedIndex = 0
    End Sub

    ''' <summary>An existing folder (folder mode), at least one shape (when listed) and a display representation.</summary>
    Public Function checkSettings(ByVal ShowMessage As Boolean) As Boolean
        Dim Errs As New List(Of String)
        ' Uses the trimmed text, so a folder of blanks counts as empty and fails before
        ' Directory.Exists is asked.
        If pFolderMode AndAlso (SourceDir.Length = 0 OrElse Not IO.Directory.Exists(SourceDir)) Then Errs.Add("Verzeichnis '" & SourceDir & "' ist nicht vorhanden")
        If pShapeList AndAlso ShpNames.Count = 0 Then Errs.Add("Keine Shape-Datei gewählt")
        If DispRepName.Length = 0 Then Errs.Add("Keine Darstellung gewählt")
        ' All failures go into one message box; with ShowMessage False only the result reports
        ' them.
        If Errs.Count > 0 AndAlso ShowMessage Then MsgBox(String.Join(vbCrLf, Errs), MsgBoxStyle.Exclamation, Text)
        If Errs.Count = 0 AndAlso pFolderMode Then pLastDir = SourceDir
        Return Errs.Count = 0
    End Function

    ''' <summary>The folder; setting it lists its shape files (names without extension).</summary>
    Public Property SourceDir As String
        Get
            Return TXT_SourceDir.Text.Trim
        End Get
        Set(value As String)
            TXT_SourceDir.Text = If(value, "")
        End Set
    End Property

    ''' <summary>The checked shapes: names without extension (folder mode) or paths (loaded shapes).</summary>
    Public Property ShpNames As List(Of String)
        Get
            Return LST_ShpNames.CheckedItems.Cast(Of String).ToList
        End Get
        Set(value As List(Of String))
            For i As Integer = 0 To LST_ShpNames.Items.Count - 1
                ' Matches names case-insensitively and unchecks every item not in value; Nothing
                ' unchecks all items.
                LST_ShpNames.SetItemChecked(i, value IsNot Nothing AndAlso value.Contains(LST_ShpNames.Items(i).ToString, StringComparer.OrdinalIgnoreCase))
            Next
        End Set
    End Property

    Public Property DispRepName As String
        Get
            ' No selection gives "" rather than Nothing, which checkSettings relies on for its
            ' Length test.
            Return If(COMB_DispRep.SelectedItem, "").ToString
        End Get
        Set(value As String)
            COMB_DispRep.SelectedItem = value
        End Set
    End Property

    Public Property DissolveBeforeExport As Boolean
        Get
            Return CHK_Dissolve.Checked
        End Get
        Set(value As Boolean)
            CHK_Dissolve.Checked = value
        End Set
    End Property

    Public Property DissolveIslandsBeforeExport As Boolean
        Get
            Return CHK_DissolveIslands.Checked
        End Get
        Set(value As Boolean)
            CHK_DissolveIslands.Checked = value
        End Set
    End Property

    Public Property OverwriteExistingFiles As Boolean
        Get
            Return CHK_Overwrite.Checked
        End Get
        Set(value As Boolean)
            CHK_Overwrite.Checked = value
        End Set
    End Property

    Private Sub TXT_SourceDir_TextChanged(sender As Object, e As EventArgs) Handles TXT_SourceDir.TextChanged
        ' Only the folder-mode import keeps the list tied to the folder; in the other modes the
        ' list is left as it is.
        If Not pFolderMode OrElse Not pShapeList Then Exit Sub
        LST_ShpNames.Items.Clear()
        If SourceDir.Length > 0 AndAlso IO.Directory.Exists(SourceDir) Then
            ' The .shp test ignores case and the files are sorted by full path, so "roads.SHP" and
            ' "a.shp" are listed as "a", then "roads", both checked.
            For Each ShpFile As String In IO.Directory.GetFiles(SourceDir).Where(Function(f) f.EndsWith(".shp", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(f) f)
                LST_ShpNames.Items.Add(IO.Path.GetFileNameWithoutExtension(ShpFile), True)
            Next
        End If
    End Sub

    Private Sub CMD_SourceDir_Click(sender As Object, e As EventArgs) Handles CMD_SourceDir.Click
        ' The browser opens at the current folder; accepting it sets SourceDir, which relists the
        ' shapes.
        Using Dlg As New FolderBrowserDialog With {.SelectedPath = SourceDir}
            If Dlg.ShowDialog(Me) = DialogResult.OK Then SourceDir = Dlg.SelectedPath
        End Using
    End Sub

End Class
